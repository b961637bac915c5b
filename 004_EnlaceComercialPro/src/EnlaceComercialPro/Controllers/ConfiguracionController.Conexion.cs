/*
 * The members the pieces of the older ConfiguracionController use and none of them declares: the
 * configuration, the connection (the one ScheduledBackupService reads ECP_Configuracion through)
 * and EnsureColumnsAsync, which adds the Nombre and RequierePin columns the module queries read
 * when an older ECP_Configuracion lacks them. Written from their callers.
 */
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

public partial class ConfiguracionController
{
    private readonly IConfiguration _configuracion;

    public ConfiguracionController(IConfiguration configuracion) { _configuracion = configuracion; }

    private string _connectionString => SecureConfigService.Decrypt(_configuracion.GetConnectionString("ConexionZALSAZO") ?? "");

    private static Task EnsureColumnsAsync(SqlConnection db) => db.ExecuteAsync(@"
        IF COL_LENGTH('dbo.ECP_Configuracion', 'Nombre') IS NULL
            ALTER TABLE dbo.ECP_Configuracion ADD Nombre NVARCHAR(200) NULL;
        IF COL_LENGTH('dbo.ECP_Configuracion', 'RequierePin') IS NULL
            ALTER TABLE dbo.ECP_Configuracion ADD RequierePin BIT NOT NULL DEFAULT(0);");
}
