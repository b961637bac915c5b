/*
 * The prospect writes web-to-lead makes on a saved lead, written from its caller over the tables the
 * pipeline repository uses (dbo.ECRMP_Prospectos, notes in ECRMP_Notas). The comment of a new lead
 * goes in as a note: the prospect table has no comment column in the source's SQL.
 */
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class ProspectosCrmDatos
{
    /// <summary>Stamps the company of origin; an origin already set is kept.</summary>
    public static Task ActualizarOrigenAsync(IDbConnection db, int idProspecto, string origen) =>
        db.ExecuteAsync(@"UPDATE dbo.ECRMP_Prospectos SET EmpresaOrigen = @o, FechaMod = SYSUTCDATETIME()
                          WHERE Id = @id AND (EmpresaOrigen IS NULL OR EmpresaOrigen = '')", new { o = origen.Trim(), id = idProspecto });

    public static Task AgregarNotaAsync(IDbConnection db, int idProspecto, string nota) =>
        db.ExecuteAsync("INSERT INTO ECRMP_Notas (IdProspecto, Texto, CreadoPor, FechaCreacion) VALUES (@id, @nota, 'WebToLead', SYSUTCDATETIME())",
            new { id = idProspecto, nota });

    public static Task<string?> ObtenerResponsableAsync(IDbConnection db, int idProspecto) =>
        db.ExecuteScalarAsync<string?>("SELECT DueñoUsuario FROM dbo.ECRMP_Prospectos WHERE Id = @id", new { id = idProspecto });

    /// <summary>The campaign goes in CampanaEvento (a blank one keeps the old value); a non-blank comment becomes a note.</summary>
    public static async Task ActualizarComentariosCampanaAsync(IDbConnection db, int idProspecto, string? comentario, string? campana)
    {
        if (!string.IsNullOrWhiteSpace(campana))
            await db.ExecuteAsync("UPDATE dbo.ECRMP_Prospectos SET CampanaEvento = @campana, FechaMod = SYSUTCDATETIME() WHERE Id = @id",
                new { campana, id = idProspecto });
        if (!string.IsNullOrWhiteSpace(comentario))
            await AgregarNotaAsync(db, idProspecto, comentario);
    }
}
