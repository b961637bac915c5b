/*
 * Every method is a static one-shot Dapper call on a connection the caller supplies, so the class
 * holds no state and the caller owns the connection's lifetime. No transaction is passed, so each
 * command runs without an explicit transaction argument. The SQL text for each call comes from
 * nsj.dltz with a fixed numeric key. The module number from ModuloTrasladoAsync feeds
 * DocumentosEngancharAsync and TrasladoExistenteAsync. Product, customer, source-document and
 * original-invoice lookups produce rows, and AjustarTrasladoAsync and RelacionarSustitucionAsync
 * are the two calls that return no data.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos
{
    /// <summary>
    /// Acceso a datos para los documentos Carta Porte (Traslado, Huérfano, Sustituto).
    /// </summary>
    public static class CartaPorteDocumentoDatos
    {
        /// <summary>Documento sin timbre: sin estado CFD 3 ni UUID fiscal previo.</summary>
        private const string SinTimbreFiltro = "NOT EXISTS (SELECT 1 FROM docDocumentCFD c WHERE c.DocumentID = d.DocumentID AND (ISNULL(c.CFDStatusID,0) = 3 OR LTRIM(RTRIM(ISNULL(c.CFDIFolioFiscal,''))) <> ''))";

        /// <summary>Módulo de los documentos Traslado, o 0 si no existe.</summary>
        public static async Task<int> ModuloTrasladoAsync(IDbConnection db)
            => (await db.ExecuteScalarAsync<int?>(nsj.dltz(14064), null)) ?? 0;

        /// <summary>Productos de flete con su ClaveUnidad.</summary>
        public static async Task<List<CpProdRow>> ProductosFleteAsync(IDbConnection db)
        {
            // ToList reads every row into memory before returning, so the list stays usable after
            // the reader is gone; a query with no matches gives an empty list, never null.
            return (await db.QueryAsync<CpProdRow>(nsj.dltz(14068))).ToList();
        }

        /// <summary>Busca clientes por texto.</summary>
        public static async Task<List<dynamic>> ClientesBuscarAsync(IDbConnection db, string texto, string qLike)
        {
            // Dapper binds the anonymous object's properties by name, so texto and qLike must keep
            // these exact names to match the query's parameters. The caller supplies both values
            // as they are, and this method adds no wildcards to qLike.
            return (await db.QueryAsync(nsj.dltz(14060),
                new { texto, qLike })).ToList();
        }

        /// <summary>Documentos candidatos a enganchar, filtrados por módulo, cliente, texto, serie y número.</summary>
        public static async Task<List<dynamic>> DocumentosEngancharAsync(IDbConnection db, int modT, long beid,
            string texto, string qLike, string qSerie, long? qNum)
        {
            // modT is the module value from ModuloTrasladoAsync, where 0 means no such module.
            // qNum may be null, and Dapper then sends it as a database null, so the query must
            // handle a missing number itself. All six names must match the query's parameter
            // names.
            return (await db.QueryAsync(nsj.dltz(14061),
                new { modT, beid, texto, qLike, qSerie, qNum })).ToList();
        }

        /// <summary>Datos del documento origen.</summary>
        public static Task<CpSrcDocRow?> DocumentoOrigenAsync(IDbConnection db, long id)
            => db.QueryFirstOrDefaultAsync<CpSrcDocRow>(nsj.dltz(14051), new { id });

        /// <summary>True si el cliente está vigente.</summary>
        public static async Task<bool> EsClienteVivoAsync(IDbConnection db, long beid)
            => (await db.ExecuteScalarAsync<int>(nsj.dltz(14062), new { beid })) > 0;

        /// <summary>ID del primer cliente vigente disponible, o 0 si no hay.</summary>
        public static async Task<long> PrimerClienteVivoAsync(IDbConnection db)
            => (await db.ExecuteScalarAsync<long?>(nsj.dltz(14067))) ?? 0;

        /// <summary>Partidas del documento origen.</summary>
        public static async Task<List<CpPartidaRow>> PartidasOrigenAsync(IDbConnection db, long id)
        {
            // One element per returned row, in the order the query yields them; a document with no
            // lines gives an empty list.
            return (await db.QueryAsync<CpPartidaRow>(nsj.dltz(14065), new { id })).ToList();
        }

        /// <summary>Producto que corresponde a una clave de producto SAT.</summary>
        public static Task<CpProdRow?> ProductoPorClaveSatAsync(IDbConnection db, string clave)
            => db.QueryFirstOrDefaultAsync<CpProdRow>(nsj.dltz(14052), new { clave });

        /// <summary>Traslado ya originado desde el documento dado, si existe.</summary>
        public static Task<CpSrcDocRow?> TrasladoExistenteAsync(IDbConnection db, long src, int modT)
            => db.QueryFirstOrDefaultAsync<CpSrcDocRow>(nsj.dltz(14053), new { src, modT });

        /// <summary>Folio visible de un documento, o cadena vacía.</summary>
        public static async Task<string> FolioAsync(IDbConnection db, long id)
        {
            // The scalar is null both when no row matches and when the stored value is NULL, and
            // the caller cannot tell these two cases apart.
            var f = await db.ExecuteScalarAsync<string?>(nsj.dltz(14063), new { id });
            // The result is normalized to an empty string, so an id with no document returns "",
            // which is the same value as a document whose folio is blank.
            return f ?? "";
        }

        /// <summary>Ajusta el traslado dado.</summary>
        public static Task AjustarTrasladoAsync(IDbConnection db, long id)
            => db.ExecuteAsync(nsj.dltz(14054), new { id });

        /// <summary>Datos del producto de flete por su ID.</summary>
        public static Task<CpProdRow?> ProductoFleteAsync(IDbConnection db, long pid)
            => db.QueryFirstOrDefaultAsync<CpProdRow>(nsj.dltz(14055), new { pid });

        /// <summary>RFC, código postal y régimen fiscal del cliente.</summary>
        public static Task<(string rfc, string cp, string regimen)> DatosCfdiClienteAsync(IDbConnection db, long cliente)
            => db.QueryFirstOrDefaultAsync<(string rfc, string cp, string regimen)>(nsj.dltz(14056), new { c = cliente });

        /// <summary>Datos del CFDI original.</summary>
        public static Task<CpOrigRow?> OriginalAsync(IDbConnection db, long id)
            => db.QueryFirstOrDefaultAsync<CpOrigRow>(nsj.dltz(14057), new { id });

        /// <summary>Sustituto ya originado desde el documento dado, si existe.</summary>
        public static Task<CpSrcDocRow?> SustitutoExistenteAsync(IDbConnection db, long src)
            => db.QueryFirstOrDefaultAsync<CpSrcDocRow>(nsj.dltz(14058), new { src });

        /// <summary>Partidas del CFDI original.</summary>
        public static async Task<List<CpOrigItemRow>> PartidasOriginalAsync(IDbConnection db, long id)
            => (await db.QueryAsync<CpOrigItemRow>(nsj.dltz(14066), new { id })).ToList();

        /// <summary>Relaciona el Sustituto con el documento y el UUID que reemplaza.</summary>
        public static Task RelacionarSustitucionAsync(IDbConnection db, long id, long src, string uuid)
            => db.ExecuteAsync(nsj.dltz(14059), new { id, src, uuid });
    }
}
