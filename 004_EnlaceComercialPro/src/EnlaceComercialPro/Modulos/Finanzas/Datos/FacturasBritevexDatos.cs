/*
 * Reads sales invoices from the V_Documentos view, building each folio by concatenating series and
 * number, and keeps a Verificaciones table that marks documents as checked. VerificacionAsync
 * separates three states: null when the document is no longer in the view, 0 when it exists
 * unverified, and 1 when a verification row is present. VerificarAsync adds a mark and
 * QuitarVerificacionAsync removes it; both return the affected row count. PDF templates are found
 * either by module id or through the module of the document's type, each taking only the first
 * match.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos;

/// <summary>Acceso a datos del catálogo de facturas de venta del ERP: listado y verificación.</summary>
public static class FacturasBritevexDatos
{
    /// <summary>Catálogo de facturas de venta del ERP en el rango de fechas.<br/>
    /// <paramref name="clienteLike"/> no nulo agrega <c>AND CNOMBRECLIE LIKE @cliente</c> (pásalo ya envuelto en comodines, p. ej. <c>"%"+nombre+"%"</c>). Parámetros: @ini, @fin y @cliente.</summary>
    public static Task<IEnumerable<dynamic>> ListarAsync(IDbConnection db, DateTime fechaIni, DateTime fechaFin, string? clienteLike)
        => db.QueryAsync<dynamic>(
            $@"SELECT CFECHA AS fechamov, CNOMBRECLIE AS nomcliente,
                       CSERIEDOCUMENTO + CAST(CFOLIO AS VARCHAR) AS folio,
                       CTOTAL AS Total, CFECHAVENCIMIENTO AS FechaVenc, CIDDOCUMENTO AS IdDocumento
                  FROM V_Documentos
                 WHERE CFECHA >= @ini AND CFECHA <= @fin
                   {(clienteLike is not null ? "AND CNOMBRECLIE LIKE @cliente" : "")}
                   AND IDDOCUMENTOMOVIMIENTOKEY IN {Sql.LStripD(Sql.FacturasVivasKey)}
                 ORDER BY CFECHA DESC",
            new { ini = fechaIni, fin = fechaFin, cliente = clienteLike }, commandTimeout: 30);

    /// <summary>Folio (<c>CSERIEDOCUMENTO + CFOLIO</c>) de una factura por su IdDocumento; null si ya no existe.</summary>
    public static Task<string?> FolioFacturaAsync(IDbConnection db, long idDocumento)
        => db.QueryFirstOrDefaultAsync<string?>(
            @"SELECT CSERIEDOCUMENTO + CAST(CFOLIO AS VARCHAR)
              FROM V_Documentos
              WHERE CIDDOCUMENTO = @id",
            new { id = idDocumento });

    /// <summary>Indica si un documento ya está registrado en Verificaciones (1) o no (0).</summary>
    public static Task<int?> VerificacionAsync(IDbConnection db, long idDocumento) =>
        db.QueryFirstOrDefaultAsync<int?>(@"SELECT (CASE WHEN ver.IdDocumento IS NULL THEN 0 ELSE 1 END) AS confirmacion 
                                         FROM V_Documentos OUTER APPLY (
                                         SELECT TOP 1 IdDocumento FROM Verificaciones WHERE V_Documentos.CIDDOCUMENTO = Verificaciones.IdDocumento
                                         ) AS ver WHERE CIDDOCUMENTO = @id", new { id = idDocumento });

    public static Task<int> VerificarAsync(IDbConnection db, long IdDocumento, string Folio, string usuario, string Notas) =>
        db.ExecuteAsync(@"INSERT INTO Verificaciones(IdDocumento, Folio, IdUsuarioAutoriza, fechaAutoriza, Notas)
                  VALUES (@IdDocumento, @Folio, @usuario, GETDATE(), @Notas)", new { IdDocumento, Folio, usuario, Notas });

    /// <summary>
    /// Deletes every row for the document, so it returns 0 when none was there and more than 1 if
    /// several marks existed.
    /// </summary>
    public static Task<int> QuitarVerificacionAsync(IDbConnection db, long idDoc) =>
        db.ExecuteAsync("DELETE FROM Verificaciones WHERE IdDocumento = @id",
            new { id = idDoc });

    /// <summary>Plantilla PDF de una factura por IdModulo explícito. Devuelve null si no existe.</summary>
    public static Task<string?> PlantillaPorModuloAsync(IDbConnection db, long moduleId)
        => db.QueryFirstOrDefaultAsync<string?>(@"SELECT TOP 1 pdf_reporte FROM V_ReportesGestionModulo WHERE IdModulo = @m", new { m = moduleId });

    /// <summary>Plantilla PDF resuelta por el tipo de documento almacenado. Devuelve null si no existe.</summary>
    public static Task<string?> PlantillaPorTipoAsync(IDbConnection db, int docType)
        => db.QueryFirstOrDefaultAsync<string?>(@"SELECT TOP 1 V_ReportesGestionModulo.pdf_reporte FROM V_ReportesGestionModulo JOIN V_DocumentosTipo ON V_DocumentosTipo.IdModulo = V_ReportesGestionModulo.IdModulo WHERE V_DocumentosTipo.DocumentosDigitalTipoId = @t", new { t = docType });
}
