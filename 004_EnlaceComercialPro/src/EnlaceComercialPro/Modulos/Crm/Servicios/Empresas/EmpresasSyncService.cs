/*
 * Reads the customer catalog of the active BriteVex company and upserts each customer into the
 * CRM's Empresas table keyed by RFC, returning counts in a SincronizacionResultado. Source rows
 * are read in one query and their websites cleaned with SitioWebSaneo. Each row is then merged
 * over one CRM connection, its origin link patched, and the row classified as new or updated by
 * comparing its creation and modification timestamps. RfcOk is computed per row with
 * ReconciliacionKeys. After the loop a backfill pass runs, and its failures never reach the
 * result.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas
{
    /// <summary>
    /// Counters for one run. Procesadas counts every source row read, including rows skipped for a
    /// missing RFC or razón social. Rows without a razón social are counted nowhere else, so
    /// Procesadas can exceed the sum of the other counters. Example: 10 rows, where 2 lack an RFC,
    /// 1 lacks a razón social, 1 fails and 6 are merged, give Procesadas 10, SinRFC 2, Omitidas 1,
    /// and Nuevas plus Actualizadas 6.
    /// </summary>
    public class SincronizacionResultado
    {
        public int Procesadas { get; set; }
        public int Nuevas { get; set; }
        public int Actualizadas { get; set; }
        public int SinRFC { get; set; }
        public int Omitidas { get; set; }
        /// <summary>
        /// Set either by an early abort, with every counter still zero, or by a failing row. In the
        /// second case the run went on, so a non-null Error does not by itself mean that nothing
        /// was written.
        /// </summary>
        public string Error { get; set; }
    }

    public class EmpresasSyncService : IEmpresasSyncService
    {
        private readonly ICrmDbContext crmDb;
        private readonly ICompanyContext empresaLorlerel;
        private readonly IEmpresaLinkBackfiller backfiller;

        public EmpresasSyncService(
            ICrmDbContext crmDb,
            ICompanyContext empresaLorlerel,
            IEmpresaLinkBackfiller backfiller)
        {
            this.crmDb = crmDb;
            this.empresaLorlerel = empresaLorlerel;
            this.backfiller = backfiller;
        }

        /// <summary>
        /// Sincroniza empresas desde la empresa BriteVex actual hacia la tabla Empresas del CRM.
        ///
        /// Upsert por RFC. Los clientes sin RFC o sin razón social no se envían al CRM;
        /// los que no tienen RFC se cuentan en SinRFC.
        /// </summary>
        public async Task<SincronizacionResultado> SincronizarDesdeLorlerelAsync(string usuario)
        {
            var r = new SincronizacionResultado();

            // A null or empty connection string means no active company, and the method returns
            // before touching the CRM.
            var cs = empresaLorlerel.ConnectionString;
            if (string.IsNullOrEmpty(cs))
            {
                r.Error = "No hay empresa BriteVex activa.";
                return r;
            }

            List<ClienteParaSincOrigen> clientes;
            try
            {
                using var conn = new SqlConnection(cs);
                // Customers whose observations already carry the 'LINK-CRM:' marker are filtered
                // out in SQL. The column aliases must match the property names of
                // ClienteParaSincOrigen for Dapper to fill them.
                var rows = await conn.QueryAsync<ClienteParaSincOrigen>(@"
                    SELECT CAST(c.CIDCLIENTEPROVEEDOR AS INT) AS BusinessEntityID,
                           c.CRAZONSOCIAL AS RazonSocial,
                           c.CRAZONCOMERCIAL AS NombreComercial,
                           c.CRFC AS RFC,
                           c.CTELEFONO1 AS Telefono, c.CEMAIL1 AS Email, c.CSITIOWEB AS SitioWeb,
                           c.CDIRECCION1 AS Direccion, c.CCIUDAD AS Ciudad, c.CESTADO AS Estado, c.CCODIGOPOSTAL AS CodigoPostal
                    FROM dbo.admCatalogoClientes c
                    WHERE c.COBSERVACIONES NOT LIKE '%LINK-CRM:%'");
                clientes = rows.AsList();

                // Se descartan las páginas web con marcado u otros caracteres no válidos.
                foreach (var c in clientes)
                {
                    // Limpiar returns null for rejected values, and in the MERGE update a null
                    // SitioWeb keeps the value already stored in the CRM.
                    c.SitioWeb = SitioWebSaneo.Limpiar(c.SitioWeb);
                }
            }
            catch (Exception ex)
            {
                // A failure while reading or cleaning aborts the run before any CRM write, leaving
                // every counter at zero.
                Console.WriteLine("Sincronizar empresas desde BriteVex" + ex);
                r.Error = "No se pudo conectar a la empresa BriteVex.";
                return r;
            }

            // Una única conexión CRM para toda la sincronización.
            using var crmConn = this.crmDb.OpenConnection();
            var empresaOrigen = empresaLorlerel.EmpresaActual;
            var tieneColGABEAndroid = false;
            try
            {
                // When this check returns true, the fragments below are spliced into the MERGE
                // text. When it returns false or throws, all four fragments are empty and the
                // statement runs as written.
                tieneColGABEAndroid = await crmConn.ExecuteScalarAsync<int>(
                    "SELECT CASE WHEN COL_ID('Empresas', 'GABE') IS NULL THEN 0 ELSE 1 END") > 0;
            }
            catch
            {
                // Si la consulta falla, la columna se trata como ausente.
                tieneColGABEAndroid = false;
            }

            var prefijo = tieneColGABEAndroid ? "Sub" : "";
            var baseSufijo = tieneColGABEAndroid ? ":" : "";

            var etiquetaAmbos = tieneColGABEAndroid ? "Ambos:"   : "";
            var etiquetaSub   = tieneColGABEAndroid ? "Sub:"     : "";

            foreach (var c in clientes)
            {
                // The counter is incremented before the skip checks, so skipped rows are included
                // in it.
                r.Procesadas++;
                if (string.IsNullOrWhiteSpace(c.RFC))
                {
                    r.SinRFC++;
                    continue;
                }
                // Rows that have an RFC but no razón social are skipped without touching any
                // counter.
                if (string.IsNullOrWhiteSpace(c.RazonSocial)) continue;

                try
                {
                    // The MERGE matches on RFC. A new RFC inserts the row with both timestamps
                    // from SYSUTCDATETIME() and the origin link set to BriteVex, this
                    // BusinessEntityID and the current company. A match overwrites
                    // BusinessEntityID and RfcOk, while each text column keeps its stored value
                    // when the source is null or empty: a customer with Telefono '' keeps its CRM
                    // phone. The link columns are only filled while they are still null.
                    await crmConn.ExecuteAsync(
                        @$"MERGE dbo.Empresas AS t
                           USING (VALUES (@BusinessEntityID, @NombreComercial, @RazonSocial, @RFC, @RfcOk,
                                           @Telefono, @Email, @SitioWeb, @Direccion, @Ciudad, @Estado, @CodigoPostal, @Usuario)) AS s
                           (BusinessEntityID, NombreComercial, RazonSocial, RFC, RfcOk, Telefono, Email, SitioWeb,
                            Direccion, Ciudad, Estado, CodigoPostal, Usuario)
                           ON t.RFC = s.RFC
                           WHEN NOT MATCHED THEN
                               INSERT (BusinessEntityID, NombreComercial, RazonSocial, RFC, RfcOk, Telefono, Email, SitioWeb,
                                       Direccion, Ciudad, Estado, CodigoPostal,
                                       FechaAlta, FechaModificacion, UsuarioCreador, UsuarioModificador,
                                       LinkOrigen, LinkOrigenBeid, LinkOrigenEmpresa{etiquetaSub})
                               VALUES (s.BusinessEntityID, s.NombreComercial, s.RazonSocial, s.RFC, s.RfcOk, s.Telefono, s.Email, s.SitioWeb,
                                       s.Direccion, s.Ciudad, s.Estado, s.CodigoPostal,
                                       SYSUTCDATETIME(), SYSUTCDATETIME(), s.Usuario, s.Usuario,
                                       'BriteVex', s.BusinessEntityID, @EmpresaOrigen{prefijo})
                           WHEN MATCHED THEN UPDATE SET
                               BusinessEntityID = s.BusinessEntityID,
                               NombreComercial  = ISNULL(NULLIF(s.NombreComercial,''), t.NombreComercial),
                               RazonSocial      = ISNULL(NULLIF(s.RazonSocial,''), t.RazonSocial),
                               RFC              = ISNULL(NULLIF(s.RFC,''), t.RFC),
                               RfcOk            = s.RfcOk,
                               Telefono         = ISNULL(NULLIF(s.Telefono,''), t.Telefono),
                               Email            = ISNULL(NULLIF(s.Email,''), t.Email),
                               SitioWeb         = ISNULL(NULLIF(s.SitioWeb,''), t.SitioWeb),
                               Direccion        = ISNULL(NULLIF(s.Direccion,''), t.Direccion),
                               Ciudad           = ISNULL(NULLIF(s.Ciudad,''), t.Ciudad),
                               Estado           = ISNULL(NULLIF(s.Estado,''), t.Estado),
                               CodigoPostal     = ISNULL(NULLIF(s.CodigoPostal,''), t.CodigoPostal),
                               FechaModificacion = SYSUTCDATETIME(),
                               UsuarioModificador = s.Usuario,
                               LinkOrigen         = COALESCE(t.LinkOrigen,         'BriteVex'),
                               LinkOrigenBeid     = COALESCE(t.LinkOrigenBeid,     s.BusinessEntityID),
                               LinkOrigenEmpresa  = COALESCE(t.LinkOrigenEmpresa,  @EmpresaOrigen){baseSufijo}{etiquetaAmbos};",
                        new
                        {
                            c.BusinessEntityID,
                            c.NombreComercial,
                            c.RazonSocial,
                            c.RFC,
                            RfcOk = ReconciliacionKeys.RfcConfiable(c.RFC) ? 1 : 0,
                            c.Telefono,
                            c.Email,
                            c.SitioWeb,
                            c.Direccion,
                            c.Ciudad,
                            c.Estado,
                            c.CodigoPostal,
                            Usuario = usuario,
                            EmpresaOrigen = empresaOrigen
                        });

                    // Fills LinkOrigenBeid on any Empresas row with this BusinessEntityID whose
                    // link is still null, which can include rows other than the one just merged.
                    await crmConn.ExecuteScalarAsync<int>(
                        "UPDATE dbo.Empresas SET LinkOrigenBeid = @id WHERE BusinessEntityID = @id AND LinkOrigenBeid IS NULL;",
                        new { id = c.BusinessEntityID });

                    // An insert writes both timestamps from SYSUTCDATETIME() in the same
                    // statement, while an update only changes FechaModificacion, so equal
                    // timestamps count the row as new. The lookup is by BusinessEntityID, not by
                    // RFC.
                    var esNueva = await crmConn.ExecuteScalarAsync<int>(
                        "SELECT CASE WHEN FechaAlta = FechaModificacion THEN 1 ELSE 0 END FROM dbo.Empresas WHERE BusinessEntityID = @id;",
                        new { id = c.BusinessEntityID });

                    if (esNueva > 0)
                    {
                        r.Nuevas++;
                    }
                    else
                    {
                        r.Actualizadas++;
                    }
                }
                catch (Exception ex)
                {
                    // A failing row is counted and skipped, and the loop continues with the next
                    // customer. Error is overwritten on each failure, so after the run it names
                    // only the last failed RFC, and its number equals the final Omitidas.
                    r.Omitidas++;
                    r.Error = $"Fila omitida #{r.Omitidas} (RFC={c.RFC})";
                    Console.WriteLine("Sincronizar empresas desde BriteVex" + ex.Message);
                }
            }

            // Pasada post-foreach para completar vínculos de origen pendientes. Los errores
            // se ignoran: la sincronización ya terminó y su resultado no debe perderse.
            try { await backfiller.BackfillAsync(null); } catch { }

            return r;
        }

        /// <summary>
        /// Row shape for the source query. Every text field can be null, since the catalog columns
        /// are read as they are.
        /// </summary>
        private sealed class ClienteParaSincOrigen
        {
            public int BusinessEntityID { get; set; }
            public string? RazonSocial { get; set; }
            public string? NombreComercial { get; set; }
            public string? RFC { get; set; }
            public string? Telefono { get; set; }
            public string? Email { get; set; }
            public string? SitioWeb { get; set; }
            public string? Direccion { get; set; }
            public string? Ciudad { get; set; }
            public string? Estado { get; set; }
            public string? CodigoPostal { get; set; }
        }
    }
}
