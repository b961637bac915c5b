/*
 * Finds the print template file for a sales document. It first asks the database which module the
 * document belongs to, then walks that module and the caller's fallback modules in order. For each
 * module it reads the configured template entries and returns the first value that names an
 * existing file on this machine. The file system is checked for every candidate.
 */
using Microsoft.Data.SqlClient;
using Dapper;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Resuelve la PLANTILLA (formato) con la que hay que imprimir/autollenar un formato
/// fiscal de BriteVex Comercial.
/// </summary>
public static class PlantillaBritevex
{
    /// <summary>Modulo de BriteVex Comercial al que pertenecen los formatos fiscales de venta.</summary>
    public const int ModuloVenta = 158;

    /// <summary>
    /// Ruta del primer archivo de plantilla existente para el documento, o null si no hay
    /// ninguno. Prueba primero el modulo asociado al documento y despues los modulos de
    /// respaldo indicados, en ese orden y sin repetir.
    /// </summary>
    public static async Task<string?> ResolverAsync(SqlConnection db, long documentId,
                                                    params int[] modulosRespaldo)
    {
        // Takes the first movement row with a positive CC_CodigoCuentaPublica, ordered by
        // CC_IDDocumentoDeVenta, and uses its CC_ConsecutivoCuentaPublica as the module. No such
        // row gives null, and then only the fallback modules are tried.
        var cuentaPublicaId = await db.ExecuteScalarAsync<int?>(@"
            SELECT  TOP (1)
                    CC_ConsecutivoCuentaPublica
            FROM    dbo.TRA_DocumentosMov
            WHERE   CC_ConsecutivoDocTraID = @documentId
              AND   CC_CodigoCuentaPublica > 0
            ORDER BY CC_IDDocumentoDeVenta", new { documentId });

        // Example: document module 12 with fallbacks 158 and 12 gives the order 12, 158, since
        // repeats are skipped.
        var modulos = new List<int>();
        if (cuentaPublicaId.HasValue) modulos.Add(cuentaPublicaId.Value);
        foreach (var m in modulosRespaldo)
            if (!modulos.Contains(m)) modulos.Add(m);

        foreach (var modulo in modulos)
        {
            // Each row yields the trimmed CT_Descripcion unless it is blank or '0', otherwise
            // CT_ConsImp. Rows with CT_ParValor 1 come first, then those with CT_ConsImp 0, then
            // the rest.
            var plantillas = await db.QueryAsync<string?>(@"
                SELECT  COALESCE(NULLIF(NULLIF(LTRIM(RTRIM(N.CT_Descripcion)), ''), '0'),
                                 C.CT_ConsImp)
                FROM    dbo.SIST_ConfTabla AS C
                LEFT JOIN dbo.SIST_NomTabla AS N
                       ON N.CT_ConsImp = C.CT_ConsImp
                      AND N.CT_Consecutivo = C.CT_ParValor
                WHERE   C.CT_ConsParam   = 54
                  AND   C.CT_ConsModulo  = @m
                  AND   C.CT_ConsTipoImp = 2
                ORDER BY CASE  WHEN C.CT_ParValor = 1 THEN 0
                               WHEN C.CT_ConsImp  = 0 THEN 1
                               ELSE                        2
                         END", new { m = modulo });

            // Blank values and paths with no file behind them are skipped, so a module whose
            // entries all miss falls through to the next one.
            foreach (var plantilla in plantillas)
                if (!string.IsNullOrWhiteSpace(plantilla)
                    && File.Exists(plantilla))
                    return plantilla;
        }

        return null;
    }

}
