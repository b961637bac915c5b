using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Acceso a dbo.crm_Prospectos (SQL directo, Dapper).</summary>
public static class ProspectosDatos
{
    /// <summary>Agrega un párrafo a las notas.</summary>
    public static Task AgregarNotaAsync(IDbConnection db, int idProspecto, string nota) =>
        db.ExecuteAsync(@"
UPDATE dbo.crm_Prospectos
SET Notas = NULLIF(CASE WHEN (ISNULL(Notas,N'') + CHAR(10) + CHAR(10) + @n) = @n
    THEN @n ELSE ISNULL(Notas,N'') + CHAR(10) + CHAR(10) + @n END, N'')
WHERE IdProspecto = @id;",
            new { n = nota, id = idProspecto });

    /// <summary>Actualiza notas y campaña de un prospecto ligado.</summary>
    public static Task NotasYCampaniaAsync(IDbConnection db, int idProspecto,
        string? notas, string? campania) =>
        db.ExecuteAsync(@"
UPDATE dbo.crm_Prospectos SET Notas=@m, Campana=@camp
WHERE IdProspecto=@id AND FechaDescarte IS NULL;",
            new { m = notas ?? "", camp = campania ?? "", id = idProspecto });

    /// <summary>Escribe OrigenEmpresa en el prospecto si sigue en 'web'.</summary>
    public static Task SellarEmpresaOrigenAsync(IDbConnection db, int idProspecto, string origen) =>
        db.ExecuteAsync(
            "UPDATE dbo.crm_Prospectos SET OrigenEmpresa=@o WHERE IdProspecto=@id AND OrigenEmpresa='web';",
            new { o = origen, id = idProspecto });

    /// <summary>Usuario al que está asignado el prospecto (null si no existe).</summary>
    public static Task<string?> AsignadoAAsync(IDbConnection db, int idProspecto) =>
        db.ExecuteScalarAsync<string?>(
            "SELECT AsignadoA FROM dbo.crm_Prospectos WHERE IdProspecto = @id;", new { id = idProspecto });

    /// <summary>Prospecto activo de la empresa a la que pertenece el contacto.</summary>
    public static Task<int?> PrimeroDeEmpresaAsync(IDbConnection db, int idEmpresa) =>
        db.ExecuteScalarAsync<int?>(
            "SELECT TOP (1) IdProspecto FROM dbo.crm_Prospectos WHERE IdEmpresa=@ie AND FechaDescarte IS NULL ORDER BY IdProspecto;",
            new { ie = idEmpresa });
}
