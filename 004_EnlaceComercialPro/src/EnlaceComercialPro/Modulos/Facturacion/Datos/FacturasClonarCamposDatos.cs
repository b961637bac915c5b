/*
 * Builds and runs the SQL that turns a freshly cloned tax document into a usable draft. A header
 * update on DocumentosSat copies only the template values that are present. The customer's tax
 * data is read as a dynamic row. The CFDsFacturacion row is either inserted through a statement
 * returned to the caller, who runs it with EjecutarAsync, or filled in afterwards by
 * CompletarCfdAsync. Both CFD methods add optional columns only when they appear in the given set
 * of column names, so one code path fits several schema variants. Every write uses the caller's
 * connection and transaction and never commits or rolls back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Facturacion.Datos
{
    /// <summary>
    /// Acceso a datos del clonado de facturas: campos completos de PartidasDocumentoSat
    /// y cabecera de DocumentosSat/CFDsFacturacion.
    /// </summary>
    public static partial class FacturasClonarCamposDatos
    {
        /// <summary>Campos de cabecera a copiar desde una plantilla. Solo se rellenan los
        /// no-null para respetar el default cuando la plantilla no tiene valor.</summary>
        public sealed record CabeceraClon(
            long?   VendedorId,
            long?   AlmacenId,
            long?   MonedaId,
            decimal? TipoCambio,
            decimal? DescuentoGlobalPerc,
            string? Comentarios);

        /// <summary>Aplica los campos no-null sobre la cabecera clonada.</summary>
        public static async Task CompletarCabeceraAsync(
            IDbConnection db, IDbTransaction tx, long documentId, CabeceraClon c)
        {
            // Collects "Column = @param" fragments. Only column names fixed in the code enter the
            // SQL text, and every value is bound as a parameter.
            var sets = new List<string>();
            var parametros = new DynamicParameters();
            parametros.Add("@id", documentId);

            // Each present field adds both a fragment and its parameter. For example, VendedorId 5
            // and TipoCambio 17.2 with the rest null give "VendedorId = @ven, TipoCambio = @tc,
            // TipoCambioDocumento = @tc".
            if (c.VendedorId.HasValue)      { var v = c.VendedorId.Value;      sets.Add("VendedorId = @ven");       parametros.Add("@ven", v); }
            if (c.AlmacenId.HasValue)       { var v = c.AlmacenId.Value;       sets.Add("AlmacenId = @alm");        parametros.Add("@alm", v); }
            if (c.MonedaId.HasValue)        { var v = c.MonedaId.Value;        sets.Add("MonedaId = @mon");         parametros.Add("@mon", v); }
            // A single @tc parameter feeds both exchange-rate columns, so the two always receive
            // the same value.
            if (c.TipoCambio.HasValue)      { var v = c.TipoCambio.Value;      sets.Add("TipoCambio = @tc");  sets.Add("TipoCambioDocumento = @tc");  parametros.Add("@tc", v); }
            if (c.DescuentoGlobalPerc.HasValue) { var v = c.DescuentoGlobalPerc.Value; sets.Add("DescuentoGlobalPerc = @dg"); parametros.Add("@dg", v); }
            // An empty or whitespace-only comment is treated like null and leaves the stored text
            // as it is.
            if (!string.IsNullOrWhiteSpace(c.Comentarios)) { sets.Add("Comentarios = @com"); parametros.Add("@com", c.Comentarios); }

            // Without this return, an all-null template would produce "SET  WHERE", which is
            // invalid SQL.
            if (sets.Count == 0) return; // nada que aplicar

            var sql = "UPDATE DocumentosSat SET " + string.Join(", ", sets) + " WHERE DocumentoId = @id;";
            await db.ExecuteAsync(sql, parametros, tx);
        }

        /// <summary>Datos fiscales del cliente (sólo lectura).</summary>
        public static Task<dynamic?> DatosFiscalesClienteAsync(
            IDbConnection db, IDbTransaction? tx, long clienteId)
        {
            // ISNULL returns empty strings instead of NULL for the regime, usage and payment-form
            // defaults, and PUE for a missing payment method. RFC and NombreFiscal come back
            // exactly as stored.
            const string sqlCliente = @"
SELECT RFC, ISNULL(RegimenFiscalReceptor,'') AS RegimenFiscalReceptor,
       ISNULL(UsoCfdiDefault,'') AS UsoCfdiDefault, ISNULL(FormaPagoDefault,'') AS FormaPagoDefault,
       ISNULL(MetodoPagoDefault,'PUE') AS MetodoPagoDefault, NombreFiscal
FROM Clientes WHERE ClienteId = @cli";
            // Returns null when no customer has this id. tx may be null so the read can run
            // outside a transaction.
            return db.QueryFirstOrDefaultAsync<dynamic>(sqlCliente, new { cli = clienteId }, tx);
        }

        /// <summary>Datos fiscales a copiar en el CFD clonado.</summary>
        public sealed record CfdClon(
            string  Rfc,
            string  MetodoPago,
            string  FormaPago,
            string  Anexo20,
            string  UsoCfdi,
            string  Regimen,
            string  Exportacion,
            string  LugarExpedicion);

        /// <summary>Construye la sentencia INSERT del CFD copiando los datos fiscales
        /// del cliente vía parámetros. Devuelve el SQL construido y los parámetros;
        /// el caller la ejecuta dentro de su transacción.</summary>
        public static Sentencia ArmarInsertarCfd(
            long documentId,
            HashSet<string> cfdCols,
            CfdClon c)
        {
            // cols and valores are parallel lists. Each column must sit at the same position as
            // its value expression, or the INSERT assigns values to the wrong columns.
            var cols = new List<string>
            {
                "DocumentoId", "EsBorrador", "RFC", "MetodoPago", "FormaPago",
                "Anexo20", "Total"
            };
            // The row is created as a draft, with EsBorrador 1 and Total 0 as literals. NULLIF
            // stores an empty payment method, payment form or Anexo20 as NULL rather than ''.
            var valores = new List<string>
            {
                "@doc", "1", "@rfc", "NULLIF(@mp,'')", "NULLIF(@fp,'')",
                "NULLIF(@an,'')", "0"
            };

            var parametros = new DynamicParameters();
            parametros.Add("@doc", documentId);
            parametros.Add("@rfc", c.Rfc);
            parametros.Add("@mp",  c.MetodoPago);
            parametros.Add("@fp",  c.FormaPago);
            parametros.Add("@an",  c.Anexo20);

            // Only one usage-code column is written, and USOCfdiId wins when both are listed.
            if (cfdCols.Contains("USOCfdiId"))     { cols.Add("USOCfdiId");     valores.Add("NULLIF(@uso,'')"); parametros.Add("@uso", c.UsoCfdi); }
            else if (cfdCols.Contains("USOCfdi"))  { cols.Add("USOCfdi");       valores.Add("NULLIF(@uso,'')"); parametros.Add("@uso", c.UsoCfdi); }
            // A blank regime or place of issue skips the column entirely. Exportacion, by
            // contrast, is always written when the column exists, and becomes NULL through NULLIF
            // if it is empty.
            if (cfdCols.Contains("RegimenFiscal") && !string.IsNullOrWhiteSpace(c.Regimen))
            {
                cols.Add("RegimenFiscal"); valores.Add("NULLIF(@reg,'')"); parametros.Add("@reg", c.Regimen);
            }
            if (cfdCols.Contains("Exportacion"))   { cols.Add("Exportacion");     valores.Add("NULLIF(@exp,'')"); parametros.Add("@exp", c.Exportacion); }
            if (cfdCols.Contains("LugarExpedicion") && !string.IsNullOrWhiteSpace(c.LugarExpedicion))
            {
                cols.Add("LugarExpedicion"); valores.Add("NULLIF(@lex,'')"); parametros.Add("@lex", c.LugarExpedicion);
            }

            // cfdCols only chooses among the literal column names above and never contributes text
            // of its own to the SQL.
            var sql = $"INSERT INTO CFDsFacturacion ({string.Join(", ", cols)}) VALUES ({string.Join(", ", valores)});";
            return new Sentencia(sql, parametros);
        }

        /// <summary>Ejecuta una sentencia ya armada por ArmarInsertarCfd dentro de la transacción activa.</summary>
        public static Task<int> EjecutarAsync(IDbConnection db, IDbTransaction tx, Sentencia s)
            => db.ExecuteAsync(s.Sql, s.Parametros, tx);

        /// <summary>
        /// Keeps the generated SQL together with its parameters, so the caller can build the
        /// statement and execute it later in the same transaction.
        /// </summary>
        public sealed record Sentencia(string Sql, DynamicParameters Parametros);

        /// <summary>Completa los campos FISCALES del CFD tras el clonado con los datos
        /// fiscales del cliente y el complemento rellenado por el usuario.
        ///
        /// Solo actualiza columnas que existen en el schema actual (igual que el alta).</summary>
        public static Task<int> CompletarCfdAsync(
            IDbConnection db, IDbTransaction tx, long documentId,
            HashSet<string> cfdCols,
            CfdClon c)
        {
            // Construye el SET dinámicamente sólo con las columnas que existen.
            // Las que faltan en el schema se silencian sin romper el SQL.
            var sets = new List<string>();
            // Unlike the insert, these values are bound without NULLIF, so an empty string is
            // written as '' rather than NULL.
            var parametros = new DynamicParameters();
            parametros.Add("@id", documentId);

            // These four columns are always set, so sets is never empty and the UPDATE is always
            // well formed.
            sets.Add("RFC = @rfc");        parametros.Add("@rfc", c.Rfc);
            sets.Add("MetodoPago = @mp");  parametros.Add("@mp",  c.MetodoPago);
            sets.Add("FormaPago = @fp");   parametros.Add("@fp",  c.FormaPago);
            sets.Add("Anexo20 = @an");     parametros.Add("@an",  c.Anexo20);

            // Uses the same column choice as ArmarInsertarCfd, so the insert and the update treat
            // a given schema alike.
            if (cfdCols.Contains("USOCfdiId"))      { sets.Add("UsoCfdiId = @uso");        parametros.Add("@uso", c.UsoCfdi); }
            else if (cfdCols.Contains("USOCfdi"))   { sets.Add("USOCfdi = @uso");          parametros.Add("@uso", c.UsoCfdi); }
            // A blank regime or place of issue leaves the stored value untouched instead of
            // clearing it.
            if (cfdCols.Contains("RegimenFiscal") && !string.IsNullOrWhiteSpace(c.Regimen))
            {
                sets.Add("RegimenFiscal = @reg");   parametros.Add("@reg", c.Regimen);
            }
            if (cfdCols.Contains("Exportacion"))    { sets.Add("Exportacion = @exp");      parametros.Add("@exp", c.Exportacion); }
            if (cfdCols.Contains("LugarExpedicion") && !string.IsNullOrWhiteSpace(c.LugarExpedicion))
            {
                sets.Add("LugarExpedicion = @lex");  parametros.Add("@lex", c.LugarExpedicion);
            }

            var sql = $"UPDATE CFDsFacturacion SET {string.Join(", ", sets)} WHERE DocumentoId = @id;";
            // Returns the affected-row count, which is 0 when no CFD row exists for documentId.
            return db.ExecuteAsync(sql, parametros, tx);
        }

        /// <summary>Devuelve los items del documento raw con todas sus columnas,
        /// ordenados por origen e item.</summary>
        public static async Task<List<dynamic>> PartidasAsync(IDbConnection db, IDbTransaction tx, long documentId)
        {
            // SELECT * brings back every column the table currently has, so callers read fields by
            // name from the dynamic rows. The sort groups items by Origen first, then by ItemId.
            const string sqlItems = @"SELECT * FROM PartidasDocumentoSat WHERE DocumentoId = @id ORDER BY Origen, ItemId";
            var rows = await db.QueryAsync<dynamic>(sqlItems, new { id = documentId }, tx);
            // Materializing the rows into a list lets callers count them and iterate them more
            // than once.
            return rows.ToList();
        }

        /// <summary>Borra una partida SAT por su ItemId.</summary>
        public static Task<int> BorrarPartidaSatAsync(IDbConnection db, IDbTransaction tx, long itemId)
            => db.ExecuteAsync("DELETE FROM PartidasDocumentoSat WHERE ItemId=@itemId", new { itemId }, tx);
    }
}
