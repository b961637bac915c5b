using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Soporte.Datos;

/// <summary>
/// Acceso a datos de HelpDeskService (SQL crudo con Dapper) para ECRMP_Tickets.
/// La validación y markdown siguen en el service.
/// </summary>
public static class HelpDeskDatos
{
    /// <summary>Titulo del ticket segun IdTicket.</summary>
    public static Task<string?> TituloAsync(IDbConnection db, int idTicket)
    {
        const string sql = @"SELECT TOP 1 Titulo FROM dbo.ECRMP_Tickets WHERE IdTicket=@id";
        return db.QueryFirstOrDefaultAsync<string>(sql, new { id = idTicket });
    }

    /// <summary>
    /// Latido del ticket: comentario, longitud del cuerpo del correo y si tiene adjuntos.
    /// Devuelve (Comentario, EmailCuerpoLen, TieneAdj).
    /// </summary>
    public static Task<(string? Comentario, int EmailCuerpoLen, int TieneAdj)> LatidoAsync(IDbConnection db, int idTicket)
    {
        const string sql = @"
SELECT Comentario,
    COALESCE(LEN(EmailCuerpo), 0) AS EmailCuerpoLen,
    CASE WHEN EmailAdjuntos IS NULL OR EmailAdjuntos = '' OR LTRIM(RTRIM(EmailAdjuntos)) IN ('[]','null') THEN 0 ELSE 1 END AS TieneAdj
FROM dbo.ECRMP_Tickets WHERE IdTicket = @id";
        return db.QueryFirstOrDefaultAsync<(string?, int, int)>(sql, new { id = idTicket });
    }
}
