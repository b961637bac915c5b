/*
 * Inserts parsed account-statement rows into ECP_EstadosCuenta in the ConexionZALSAZO database and
 * tags each row with the uploading user.
 */
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public class EstadoCuentaService : IEstadoCuentaService
{
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;

    public EstadoCuentaService(Microsoft.Extensions.Configuration.IConfiguration config)
    {
        _config = config;
    }

    public async Task<int> GuardarMovimientosAsync(List<EstadoCuentaFila> filas, string usuario)
    {
        var connStr = _config.GetSecureConnectionString("ConexionZALSAZO");
        using var db = new SqlConnection(connStr);
        
        var sql = @"INSERT INTO ECP_EstadosCuenta (Fecha, Referencia, Concepto, Cargos, Abonos, Saldo, UsuarioCarga) 
                           VALUES (@Fecha, @Referencia, @Concepto, @Cargos, @Abonos, @Saldo, @usuario)";
                           
        // Dapper opens the closed connection itself, runs the INSERT once per element and returns
        // the summed affected-row count, so an empty list runs nothing and returns 0. No
        // transaction is passed, so each row is committed on its own.
        return await db.ExecuteAsync(sql, filas.Select(f => new { 
            f.Fecha, 
            f.Referencia, 
            f.Concepto, 
            f.Cargos, 
            f.Abonos, 
            f.Saldo, 
            usuario 
        }));
    }
}
