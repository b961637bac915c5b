/*
 * Reads and writes CRM prospects through Dapper, opening a fresh connection from the injected
 * context on every call and disposing it when the call ends. The list, its polling signature and
 * the KPIs share one set of stage tests: an OUTER APPLY over the stage catalog flags a status as
 * won or lost, and the literal statuses GANADO and PERDIDO also count. Because of this, a list and
 * its signature always cover the same rows. Owner and origin-company filters are skipped when
 * empty and compare case- and accent-insensitively. Stage transitions are handed to the pipeline
 * engine, and the stage and close-reason catalogs are read through a cache keyed by database name.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    public class PipelineRepository : IPipelineRepository
    {
        /// <summary>
        /// Provides OpenConnection for the CRM tables, OpenEcpConnection for the user views, and
        /// DatabaseName as the cache partition.
        /// </summary>
        private readonly ICrmDbContext _db;

        // Banderas de etapa tomadas del catálogo (OUTER APPLY: no filtra filas sin etapa) o del estatus literal.
        private const string etJoin = @"
                OUTER APPLY (SELECT MAX(CAST(e.EsGanada AS INT)) AS G, MAX(CAST(e.EsPerdida AS INT)) AS P
                             FROM ECRMP_Etapas e WHERE e.Estatus = p.Estatus) et";
        /// <summary>
        /// The APPLY aggregates without GROUP BY, so it always yields one row; a status missing
        /// from the catalog gets G NULL, which ISNULL turns into not-won. MAX collapses duplicate
        /// catalog rows for the same status into one flag.
        /// </summary>
        private const string pGanado = "(ISNULL(et.G, 0) = 1 OR p.Estatus = 'GANADO')";
        /// <summary>
        /// Mirrors the won test using the catalog's EsPerdida flag or the literal PERDIDO.
        /// </summary>
        private const string pPerdido = "(ISNULL(et.P, 0) = 1 OR p.Estatus = 'PERDIDO')";
        /// <summary>
        /// Active means the negation of both tests above, with FUSIONADO also excluded; for
        /// example, a status present in no catalog row and not GANADO or PERDIDO counts as active.
        /// </summary>
        private const string pActivos = "(NOT (ISNULL(et.G, 0) = 1 OR p.Estatus = 'GANADO') AND NOT (ISNULL(et.P, 0) = 1 OR p.Estatus = 'PERDIDO') AND ISNULL(p.Estatus, '') <> 'FUSIONADO')";

        public PipelineRepository(ICrmDbContext db) { _db = db; }

        /// <summary>
        /// Used for duplicate detection: the input is trimmed and upper-cased and compared with
        /// UPPER(Rfc), so "abc123" and "ABC123" match. The method returns null when no row
        /// qualifies.
        /// </summary>
        public async Task<int?> BuscarIdPorRfcAsync(string rfc)
        {
            // Blank input returns null without opening a connection.
            if (string.IsNullOrWhiteSpace(rfc)) return null;
            using var cn = _db.OpenConnection();
            // Solo un RFC completo (12/13 caracteres) cuenta como duplicado.
            return await cn.QueryFirstOrDefaultAsync<int?>(
                "SELECT TOP 1 Id FROM dbo.ECRMP_Prospectos WHERE UPPER(Rfc) = @rfc AND LEN(LTRIM(RTRIM(Rfc))) IN (12,13)", new { rfc = rfc.Trim().ToUpperInvariant() });
        }

        // Liga el prospecto ganado con la empresa cliente creada al convertirlo.
        public async Task LigarEmpresaConvertidaAsync(int idProspecto, int idEmpresa)
        {
            using var cn = _db.OpenConnection();
            // The EmpresaClienteId IS NULL guard makes the link write-once: a later call with
            // another company updates zero rows and raises nothing. EliminarAsync refuses to
            // delete prospects linked this way.
            await cn.ExecuteAsync(@"UPDATE dbo.ECRMP_Prospectos
                                   SET EmpresaClienteId=@idEmpresa WHERE Id=@idProspecto AND EmpresaClienteId IS NULL",
                                   new { idProspecto, idEmpresa });
        }

        /// <summary>
        /// estatus ACTIVOS, GANADO or PERDIDO picks one bucket; a blank or any other value lists
        /// every row with EnPipeline = 1. TieneTareaPendiente is 1 only when FechaPxUtc is already
        /// past and the literal status is neither GANADO nor PERDIDO.
        /// </summary>
        public async Task<IEnumerable<Prospecto>> ListarAsync(string estatus, string texto, string soloDe = null, string empOrigen = null)
        {
            using var cn = _db.OpenConnection();
            // Filtro por bandera calculada de etapa; soloDe: scope de agente; empOrigen: aislamiento por empresa.
            var sql = $@"SELECT p.Id, p.Nombre, p.Institucion, p.ContactoCorreo, p.ContactoTelefono, p.Valor,
                       p.Estatus, et.G AS _etG, et.P AS _etP,
                       p.EnPipeline, p.DueñoUsuario, p.OleadaId, o.Nombre AS OleadaNombre, p.Score,
                       p.FechaCreacionUtc, p.FechaCierreFormal, p.Source, p.EmpresaOrigen,
                       CAST(CASE WHEN p.FechaPxUtc IS NOT NULL AND p.FechaPxUtc < SYSUTCDATETIME()
                                  AND p.Estatus NOT IN ('GANADO','PERDIDO') THEN 1 ELSE 0 END AS BIT) AS TieneTareaPendiente
                 FROM ECRMP_Prospectos p LEFT JOIN ECRMP_Oleadas o ON o.Id = p.OleadaId{etJoin}
                 WHERE p.EnPipeline = 1
                   AND (ISNULL(@estatus, 'TODO') NOT IN ('ACTIVOS', 'GANADO', 'PERDIDO')
                        OR (@estatus = 'ACTIVOS' AND {pActivos})
                        OR (@estatus = 'GANADO' AND {pGanado})
                        OR (@estatus = 'PERDIDO' AND {pPerdido}))
                   AND (ISNULL(@soloDe, '') = '' OR p.DueñoUsuario = @soloDe COLLATE Latin1_General_CI_AI)
                   AND (ISNULL(@empOrigen, '') = '' OR ISNULL(p.EmpresaOrigen,'') = @empOrigen COLLATE Latin1_General_CI_AI)
                   AND (@texto IS NULL OR p.Nombre LIKE @likeTexto OR p.ContactoCorreo LIKE @likeTexto OR p.ContactoTelefono LIKE @likeTexto OR p.Rfc LIKE @likeTexto OR p.Institucion LIKE @likeTexto)
                 ORDER BY p.Estatus, p.Score DESC, p.Nombre";
            // Blank estatus and texto become null so the SQL short-circuits skip those filters.
            // likeTexto wraps the raw text in wildcards: "ana" becomes "%ana%" and is matched
            // against name, email, phone, RFC and institution.
            return await cn.QueryAsync<Prospecto>(sql, new
            {
                estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
                texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
                likeTexto = "%" + texto + "%",
                soloDe,
                empOrigen
            });
        }

        // Latido: firma barata del dataset (count + max FechaMod) para que el cliente solo
        // repinte cuando cambia. Misma vista y predicados que ListarAsync.
        public async Task<string> LatidoAsync(string estatus, string soloDe = null, string empOrigen = null)
        {
            using var cn = _db.OpenConnection();
            // The signature is a CHECKSUM of the row count and the newest FechaMod in style 126
            // cut to 19 characters. It therefore changes when rows are added or removed, or when
            // the latest modification moves to a different second. With no rows the inputs are "0"
            // and an empty string, which still produce a number.
            var sql = $@"SELECT ISNULL(CONVERT(varchar(12), CHECKSUM(CONVERT(varchar(12), COUNT(*)), ISNULL(CONVERT(varchar(19), MAX(p.FechaMod), 126), ''))), '-')
                         FROM ECRMP_Prospectos p{etJoin}
                         WHERE p.EnPipeline = 1
                           AND (ISNULL(@estatus, 'TODO') NOT IN ('ACTIVOS', 'GANADO', 'PERDIDO')
                                OR (@estatus = 'ACTIVOS' AND {pActivos})
                                OR (@estatus = 'GANADO' AND {pGanado})
                                OR (@estatus = 'PERDIDO' AND {pPerdido}))
                           AND (ISNULL(@soloDe, '') = '' OR p.DueñoUsuario = @soloDe COLLATE Latin1_General_CI_AI)
                           AND (ISNULL(@empOrigen, '') = '' OR ISNULL(p.EmpresaOrigen,'') = @empOrigen COLLATE Latin1_General_CI_AI)";
            // Search text is not a parameter, so the signature follows the bucket, owner and
            // company scope of ListarAsync but ignores texto. A null scalar becomes "-".
            return await cn.ExecuteScalarAsync<string>(sql, new { estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus, soloDe, empOrigen }) ?? "-";
        }

        public async Task<Prospecto> GetAsync(int id)
        {
            using var cn = _db.OpenConnection();
            // Returns null when no row has that id.
            return await cn.QueryFirstOrDefaultAsync<Prospecto>("SELECT * FROM ECRMP_Prospectos WHERE Id = @id", new { id });
        }

        public async Task<string> DuenoDeAsync(int id)
        {
            using var cn = _db.OpenConnection();
            // Returns null both for a missing prospect and for one with no owner.
            return await cn.QueryFirstOrDefaultAsync<string>("SELECT DueñoUsuario FROM ECRMP_Prospectos WHERE Id=@id", new { id });
        }

        /// <summary>Agentes migrables (los que cubre el filtro de Seguridad) con sus abiertos.</summary>
        public async Task<IEnumerable<AgenteCarga>> AgentesConCargaAsync()
        {
            // Candidate agents are read from the other database's security view, matched by a
            // substring of rol_negocio.
            using var cn = _db.OpenEcpConnection();
            var titulos = (await cn.QueryAsync<string>($"SELECT Nombre FROM dbo.Vw_ECP_SeguridadUsuariosFiltro WHERE rol_negocio LIKE '%{EcpTitulos.VendedorEnCatalogo}%'")).ToList();
            if (titulos.Count == 0)   // sin datos en la vista → fallback por rol de specialty
                titulos = (await cn.QueryAsync<string>($"SELECT NombreUsuario FROM dbo.Vw_ECP_UsuariosActivosSegSpecialty WHERE RolEspecialidad='{EcpTitulos.VendedorSpecialty}'")).ToList();
            // With no candidates, the CRM query is skipped and an empty list is returned.
            if (titulos.Count == 0) return new List<AgenteCarga>();

            using var cn2 = _db.OpenConnection();
            // Dapper expands @pool into one parameter per name. Workload counts pipeline rows that
            // are not literally PERDIDO and have an owner, so GANADO rows still add to it.
            var cargas = (await cn2.QueryAsync<(string Usuario, int N)>(@"SELECT DueñoUsuario AS Usuario, COUNT(*) AS N FROM ECRMP_Prospectos
                WHERE EnPipeline = 1 AND Estatus <> 'PERDIDO' AND ISNULL(DueñoUsuario,'') <> '' AND DueñoUsuario IN @pool GROUP BY DueñoUsuario",
                new { pool = titulos }))
                .ToDictionary(x => x.Usuario, x => x.N, StringComparer.OrdinalIgnoreCase);
            // Every candidate appears, with 0 when it has no counted rows, ordered least-loaded
            // first. For example, ana with 3 and luis with 0 yields luis, then ana. OrderBy is
            // stable, so ties keep the view's order.
            return titulos.Select(u => new AgenteCarga { Usuario = u, Abiertos = cargas.TryGetValue(u, out var n) ? n : 0 })
                          .OrderBy(a => a.Abiertos).ToList();
        }

        public async Task AsignarAsync(int idProspecto, string usuario)
        {
            using var cn = _db.OpenConnection();
            // A blank user clears the owner; any other value is trimmed. Stamping FechaMod changes
            // the LatidoAsync signature, so polling clients repaint.
            await cn.ExecuteAsync("UPDATE dbo.ECRMP_Prospectos SET DueñoUsuario=@u, FechaMod=SYSUTCDATETIME() WHERE Id=@id",
                new { id = idProspecto, u = string.IsNullOrWhiteSpace(usuario) ? null : usuario.Trim() });
        }

        /// <summary>Prospectos aún SIN agente (el scope del bucle «migrar» — nunca mueve los ya asignados).</summary>
        public async Task<int> SinAsignarCountAsync(string empOrigen = null)
        {
            using var cn = _db.OpenConnection();
            // Unassigned means a null or empty owner; PERDIDO rows are excluded but GANADO rows
            // are counted. Here only null skips the company filter, and the comparison uses the
            // column's own collation. An empty string counts only rows whose origin is empty.
            return await cn.ExecuteScalarAsync<int>(@"SELECT COUNT(*) FROM ECRMP_Prospectos
                WHERE EnPipeline = 1 AND Estatus <> 'PERDIDO' AND ISNULL(DueñoUsuario,'') = ''
                  AND (@empOrigen IS NULL OR EmpresaOrigen = @empOrigen)", new { empOrigen }); // aislamiento por empresa: el bucle no cruza
        }

        /// <summary>Sella EmpresaOrigen en un prospecto que aún no la tiene, con la empresa de la sesión.
        /// Un origen ya registrado no se sobrescribe.</summary>
        public async Task SellarEmpresaOrigenAsync(int idProspecto, string empresa)
        {
            // Non-positive ids and blank company names return without touching the database.
            if (idProspecto <= 0 || string.IsNullOrWhiteSpace(empresa)) return;
            using var cn = _db.OpenConnection();
            // The guard leaves any non-empty origin untouched, so the first company stamped wins
            // and repeated calls are harmless. FechaMod changes only when a row is actually
            // stamped.
            await cn.ExecuteAsync(@"UPDATE dbo.ECRMP_Prospectos SET EmpresaOrigen = @o, FechaMod = SYSUTCDATETIME()
                                    WHERE Id = @id AND (EmpresaOrigen IS NULL OR EmpresaOrigen = '')",
                                    new { o = empresa.Trim(), id = idProspecto });
        }

        /// <summary>
        /// A positive IdProspecto updates that row and returns the same id; a null or non-positive
        /// id inserts a new row and returns its identity.
        /// </summary>
        public async Task<int> GuardarAsync(ProspectoReq req, string usuario)
        {
            using var cn = _db.OpenConnection();
            if (req.IdProspecto is int id && id > 0)
            {
                // The update leaves Estatus, EnPipeline, owner, origin, Source and creation date
                // untouched, so stage, assignment and origin change only through their own
                // methods. An id with no matching row updates nothing and is still returned.
                await cn.ExecuteAsync(@"UPDATE dbo.ECRMP_Prospectos SET Nombre=@Nombre, Institucion=@Institucion, Sector=@Sector,
                    Giro=@Giro, Ciudad=@Ciudad, Estado=@Estado, Telefono=@Telefono, Rfc=@Rfc, SistemaActual=@SistemaActual,
                    SistemaVenceUtc=@SistemaVenceUtc, ContactoNombre=@ContactoNombre, ContactoCargo=@ContactoCargo,
                    ContactoCorreo=@ContactoCorreo, ContactoTelefono=@ContactoTelefono, Valor=@Valor, OleadaId=@OleadaId,
                    CampanaEvento=@CampanaEvento, ReferidoPor=@ReferidoPor, Temperatura=@Temperatura, Potencial=@Potencial,
                    NumSucursales=@NumSucursales, RolEmpresa=@RolEmpresa, ProductoInteres=@ProductoInteres, EbitdaAprox=@EbitdaAprox,
                    NomGiroSat=@NomGiroSat, VendedorAsignado=@VendedorAsignado,
                    ConvertidoMigrado=@ConvertidoMigrado, FechaClienteDesde=@FechaClienteDesde, CiudadMigra=@CiudadMigra, CuentaBancaria=@CuentaBancaria,
                    PreferenciaPago=@PreferenciaPago, FormaPagoPreferida=@FormaPagoPreferida, HorarioContacto=@HorarioContacto,
                    ZonaHoraria=@ZonaHoraria, LenguajePreferido=@LenguajePreferido, ConsentimientoEmail=@ConsentimientoEmail,
                    FechaUltimaInteraccionUtc=@FechaUltimaInteraccionUtc,
                    FechaMod=SYSUTCDATETIME()  /* sello llave-de-conflicto (0155/0156 D1) */
                    WHERE Id=@IdProspecto", req);
                return id;
            }
            // Insert defaults are status NUEVO, value 0, temperature TIBIO and source MANUAL, and
            // EnPipeline is always 1. The owner column is bound to the Usuario property of req.
            var sql = @"INSERT INTO dbo.ECRMP_Prospectos (Nombre, Institucion, Sector, Giro, Estado, Ciudad, Telefono, Rfc, SistemaActual,
                SistemaVenceUtc, ContactoNombre, ContactoCargo, ContactoCorreo, ContactoTelefono, Estatus, Valor, EnPipeline, DueñoUsuario,
                OleadaId, FechaCreacionUtc, Source, CampanaEvento, ReferidoPor, Temperatura, Potencial, NumSucursales, RolEmpresa,
                ProductoInteres, EbitdaAprox, FromEmpresaComercialId,
                ConvertidoMigrado, FechaClienteDesde, CiudadMigra, CuentaBancaria, PreferenciaPago, FormaPagoPreferida, HorarioContacto, ZonaHoraria, LenguajePreferido, ConsentimientoEmail)
                VALUES (@Nombre,@Institucion,@Sector,@Giro,@Estado,@Ciudad,@Telefono,@Rfc,@SistemaActual,@SistemaVenceUtc,@ContactoNombre,@ContactoCargo,@ContactoCorreo,@ContactoTelefono,
                ISNULL(@Estatus,'NUEVO'),ISNULL(@Valor,0),1,@Usuario,@OleadaId,SYSUTCDATETIME(),ISNULL(@Source,'MANUAL'),@CampanaEvento,@ReferidoPor,ISNULL(@Temperatura,'TIBIO'),@Potencial,@NumSucursales,@RolEmpresa,@ProductoInteres,@EbitdaAprox,@FromEmpresaComercialId,
                @ConvertidoMigrado,@FechaClienteDesde,@CiudadMigra,@CuentaBancaria,@PreferenciaPago,@FormaPagoPreferida,@HorarioContacto,@ZonaHoraria,@LenguajePreferido,@ConsentimientoEmail);
                SELECT CAST(SCOPE_IDENTITY() AS INT);";
            // SCOPE_IDENTITY in the same batch returns this insert's identity, cast to int for
            // ExecuteScalar.
            return await cn.ExecuteScalarAsync<int>(sql, req);
        }

        public async Task EliminarAsync(int id)
        {
            using var cn = _db.OpenConnection();
            // Every statement passes tx, so the child deletes and the prospect delete commit
            // together or not at all.
            using var tx = cn.BeginTransaction();
            try
            {
                await cn.ExecuteAsync("DELETE FROM ECRMP_Interacciones WHERE IdProspecto=@id", new { id }, tx);
                await cn.ExecuteAsync("DELETE FROM ECRMP_Checklist WHERE IdProspecto=@id", new { id }, tx);
                // The link check runs inside the transaction after the child deletes. A linked
                // prospect throws, and the rollback restores its interactions and checklist.
                if (await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECRMP_Prospectos WHERE Id=@id AND EmpresaClienteId IS NOT NULL", new { id }, tx) > 0)
                    throw new InvalidOperationException("El prospecto ya está ligado a una empresa cliente y no puede eliminarse.");
                // Tasks reference the prospect by IdEmpresa together with TipoEmpresa PROSPECTO.
                // Their history rows are removed through the join first, then the tasks
                // themselves. The id comparisons are made directly, without a collation clause.
                await cn.ExecuteAsync("DELETE h FROM CRM_Historial h JOIN CRM_Tareas t ON t.Id=h.TareaId WHERE t.IdEmpresa=@id AND t.TipoEmpresa='PROSPECTO'", new { id }, tx);
                await cn.ExecuteAsync("DELETE FROM CRM_Tareas WHERE IdEmpresa=@id AND TipoEmpresa='PROSPECTO'", new { id }, tx);
                await cn.ExecuteAsync("DELETE FROM ECRMP_Prospectos WHERE Id=@id", new { id }, tx);
                tx.Commit();
            }
            catch { tx.Rollback(); throw; }
        }

        /// <summary>
        /// Builds an engine per call with only the database context and passes fixed positional
        /// flags; all transition rules live in CambiarEtapaAsync.
        /// </summary>
        public async Task CambiarEstatusAsync(int id, string nuevoEstatus, string usuario)
        {
            // Ruta única: toda transición pasa por el motor (CambiarEtapaAsync), sin reglas paralelas.
            await new PipelineAvanzadoService(_db, null, null).CambiarEtapaAsync(id, nuevoEstatus, usuario,
                null, false, false, true);
        }

        /// <summary>
        /// The database is queried only when CrmCache holds no entry for this key under the current
        /// database name.
        /// </summary>
        public async Task<IEnumerable<EtapaKanban>> ListarEtapasKanbanAsync()
            => await CrmCache.GetOrAddCatalogoAsync(_db.DatabaseName, "catalogoEtapasKanban", () => ListarEtapasKanbanDbAsync());
        private async Task<List<EtapaKanban>> ListarEtapasKanbanDbAsync()
        {
            using var cn = _db.OpenConnection();
            // Only active stages are returned, sorted by Orden.
            return (await cn.QueryAsync<EtapaKanban>(
                @"SELECT Id, Estatus, Etiqueta, Orden, Color, Icono, LimiteWip, TipoAccion, EsGanada, EsPerdida, EsInicial, PermiteCampanaConfigurable
                  FROM dbo.ECRMP_Etapas WHERE Activo=1 ORDER BY Orden")).ToList();
        }

        public async Task<IEnumerable<MotivoCierreLite>> ListarMotivosAsync(string tipo)
        {
            // A null tipo shares the cache entry of the empty string, and the query then matches
            // rows whose Tipo is empty.
            string key = tipo ?? "";
            // The key embeds the type, so each type caches its own list; for example, tipo "X" is
            // stored under "catalogoMotivosCierre:X".
            return await CrmCache.GetOrAddCatalogoAsync(_db.DatabaseName, $"catalogoMotivosCierre:{key}", () => ListarMotivosDbAsync(key));
        }
        private async Task<List<MotivoCierreLite>> ListarMotivosDbAsync(string tipo)
        {
            using var cn = _db.OpenConnection();
            return (await cn.QueryAsync<MotivoCierreLite>(
                @"SELECT Id, Clave, Etiqueta, CampanaEventoPorDefecto, UrlFallback, Color, Requiere2Capa
                  FROM dbo.ECRMP_MotivosCierre WHERE Activo=1 AND Tipo=@tipo ORDER BY Id",
                new { tipo })).ToList();
        }

        public async Task<PipelineKpis> KpisAsync(string soloDe = null, string empOrigen = null)
        {
            using var cn = _db.OpenConnection();
            // Inlines the same won, lost and active tests as the shared predicates, with different
            // column aliases. Pipeline sums Valor over active rows and Forecast sums Valor over
            // won rows, and ISNULL turns both into 0 when nothing matches. No estatus filter
            // applies, so every EnPipeline row in scope is considered.
            var sql = @"SELECT
                SUM(CASE WHEN NOT (ISNULL(et.EsGanada,0)=1 OR p.Estatus='GANADO') AND NOT (ISNULL(et.EsPerdida,0)=1 OR p.Estatus='PERDIDO') AND ISNULL(p.Estatus,'') <> 'FUSIONADO' THEN 1 ELSE 0 END) AS Activos,
                SUM(CASE WHEN ISNULL(et.EsGanada,0)=1 OR p.Estatus='GANADO' THEN 1 ELSE 0 END) AS Ganados,
                SUM(CASE WHEN ISNULL(et.EsPerdida,0)=1 OR p.Estatus='PERDIDO' THEN 1 ELSE 0 END) AS Perdidos,
                ISNULL(SUM(CASE WHEN NOT (ISNULL(et.EsGanada,0)=1 OR p.Estatus='GANADO') AND NOT (ISNULL(et.EsPerdida,0)=1 OR p.Estatus='PERDIDO') AND ISNULL(p.Estatus,'') <> 'FUSIONADO' THEN p.Valor ELSE 0 END),0) AS Pipeline,
                ISNULL(SUM(CASE WHEN ISNULL(et.EsGanada,0)=1 OR p.Estatus='GANADO' THEN p.Valor ELSE 0 END),0) AS Forecast
               FROM dbo.ECRMP_Prospectos p OUTER APPLY (SELECT MAX(CAST(e.EsGanada AS INT)) AS EsGanada, MAX(CAST(e.EsPerdida AS INT)) AS EsPerdida FROM ECRMP_Etapas e WHERE e.Estatus = p.Estatus) et
               WHERE p.EnPipeline=1
                 AND (ISNULL(@soloDe,'') = '' OR p.DueñoUsuario = @soloDe COLLATE Latin1_General_CI_AI)
                 AND (ISNULL(@empOrigen,'') = '' OR ISNULL(p.EmpresaOrigen,'') = @empOrigen COLLATE Latin1_General_CI_AI)";
            // An aggregate without GROUP BY always returns one row. With no matching rows,
            // Activos, Ganados and Perdidos arrive as NULL because only Pipeline and Forecast are
            // wrapped in ISNULL.
            return await cn.QueryFirstOrDefaultAsync<PipelineKpis>(sql, new { soloDe, empOrigen }) ?? new PipelineKpis();
        }
    }
}
