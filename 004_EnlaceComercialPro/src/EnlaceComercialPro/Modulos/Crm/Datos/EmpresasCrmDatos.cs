using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Acceso a crm_Empresas.</summary>
public static class EmpresasCrmDatos
{
    /// <summary>Escribe OrigenEmpresa en la empresa si sigue en 'web'.</summary>
    public static Task SellarEmpresaOrigenAsync(IDbConnection db, int idEmpresa, string origen) =>
        db.ExecuteAsync(
            "UPDATE dbo.crm_Empresas SET OrigenEmpresa=@o WHERE IdEmpresa=@id AND OrigenEmpresa='web';",
            new { o = origen, id = idEmpresa });

    /// <summary>Correos de los contactos de la empresa.</summary>
    public static Task<IEnumerable<string>> CorreosDeContactosAsync(IDbConnection db, int idEmpresa) =>
        db.QueryAsync<string>(
            "SELECT LOWER(NULLIF(Correo,'')) FROM dbo.crm_Contactos WHERE IdEmpresa=@ie AND Correo IS NOT NULL AND Correo<>'';",
            new { ie = idEmpresa });
}
