/*
 * Finds likely duplicate prospects and merges them. BuscarDuplicadosAsync normalizes the incoming
 * email, RFC, phone, company and name, pulls up to 200 active non-client rows that share any
 * coarse key, and scores each field match. ResolverParaIngestaAsync reuses that search during
 * import and returns the best candidate scoring at least 70, or 0 if none does. FusionarAsync
 * checks both records, takes a per-pair application lock inside one transaction, repoints every
 * listed child table from the duplicate to the survivor, adds a note, and retires the duplicate.
 * The private normalizers are shared by the search filter and the scoring, so both compare the
 * same forms.
 */
using EnlaceComercialPro.Services.Crm;
using System.Text;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dedup
{
    public class ProspectoDedupService : IProspectoDedupService
    {
        private readonly ICrmDbContext _db;
        private const int UmbralFusion = 70, UmbralAuto = 90;
        public const int ThresholdFuzzy = UmbralFusion;
        public ProspectoDedupService(ICrmDbContext db) { _db = db; }

        /// <summary>
        /// Returns at most five candidates scoring 33 or more, highest first. excluirId leaves one
        /// record out, soloDe limits the search to one EstatusInterno, and a null or empty
        /// empresaOrigen means any origin.
        /// </summary>
        public async Task<List<DupCandidato>> BuscarDuplicadosAsync(DedupQuery q, int? excluirId, string? soloDe, string? empresaOrigen = null)
        {
            var correo = NormalizarCorreo(q.Correo); var rfc = !string.IsNullOrWhiteSpace(q.Rfc) ? NormalizarRfc(q.Rfc!) : "";
            var tel = NormalizarTelefono(q.Telefono); var empN = NormalizarEmpresa(q.Empresa); var nomN = NormalizarNombre(q.Nombre);
            // A name alone never starts a search: with no email, no RFC, fewer than 7 phone digits
            // and a company shorter than 4 characters, the result is an empty list.
            if (correo == "" && rfc == "" && tel.Length < 7 && empN.Length < 4) return new();
            // The SQL filter matches only the last 7 digits with LIKE so that stored numbers in
            // other formats are still fetched; the exact 10-digit comparison happens later in
            // scoring.
            var telSuf = tel.Length >= 7 ? tel.Substring(tel.Length - 7) : "";
            // Only the first word of the normalized company is sent to LIKE, which keeps the
            // prefilter broad.
            var empTok = empN.Length >= 4 ? empN.Split(' ')[0] : "";

            using var cn = _db.OpenConnection();
            // Rows with IdEstatus -1 are excluded, and merged duplicates are set to that status,
            // so they never come back as candidates.
            var rows = await cn.QueryAsync<DupCandidato>(@"SELECT TOP 200 * FROM Prospectos WHERE IdEstatus<>-1 AND EsCliente=0 AND (@soloDe IS NULL OR EstatusInterno=@soloDe) AND (@empresaOrigen IS NULL OR @empresaOrigen='' OR OrigenRegistro=@empresaOrigen) AND (@excl IS NULL OR Id<>@excl) AND ((@email<>'' AND Correo=@email) OR (@rfc<>'' AND RFC=@rfc) OR (@telLike<>'' AND Telefono LIKE '%'+@telLike+'%') OR (@empLike<>'' AND Empresa LIKE '%'+@empLike+'%'))",
                new { excl = excluirId, soloDe, empresaOrigen, email = correo, rfc, telLike = telSuf, empLike = empTok });

            var list = new List<DupCandidato>();
            foreach (var c in rows)
            {
                int score = 0; var razones = new List<string>();
                // Stored values are normalized the same way before comparison, because the SQL
                // equality on Correo and RFC runs on the raw column text.
                if (correo != "" && NormalizarCorreo(c.Correo) == correo) { score += 45; razones.Add("Correo idéntico"); }
                if (rfc != "" && NormalizarRfc(c.RFC) == rfc) { score += 45; razones.Add("RFC idéntico"); }
                // Phone points need at least 10 digits on the query side, so a 7 to 9 digit number
                // can fetch rows but never scores.
                if (tel.Length >= 10 && NormalizarTelefono(c.Telefono) == tel) { score += 35; razones.Add("Teléfono idéntico"); }
                var empC = NormalizarEmpresa(c.Empresa);
                // An exact company match (34) outranks containment (23), and containment is only
                // checked when both names have at least 5 characters.
                if (empN != "" && empC != "" && empC == empN) { score += 34; razones.Add("Empresa idéntica"); }
                else if (empN.Length >= 5 && empC.Length >= 5 && (empC.Contains(empN) || empN.Contains(empC))) { score += 23; razones.Add("Empresa similar"); }
                if (nomN != "" && NormalizarNombre(c.Nombre) == nomN) { score += 23; razones.Add("Nombre idéntico"); }
                // At 33, an identical company alone qualifies, but a similar company or an
                // identical name alone (23) does not; both together give 46 and do. Email plus
                // identical company gives 79, enough for automatic matching.
                if (score >= 33)
                {
                    c.Score = score; c.Motivo = string.Join(" · ", razones); list.Add(c);
                }
            }
            return list.OrderByDescending(x => x.Score).Take(5).ToList();
        }

        public async Task<int> ResolverParaIngestaAsync(DedupQuery q, string? empresaOrigen = null)
        {
            // An RFC that is not 12 or 13 characters long is cleared on the caller's query object,
            // so it neither filters nor scores.
            if (string.IsNullOrEmpty(q.Rfc) || (q.Rfc.Length != 12 && q.Rfc.Length != 13)) q.Rfc = null;
            // The list is already sorted by descending score, so this picks the highest candidate
            // at or above 70.
            var dup = (await BuscarDuplicadosAsync(q, null, null, empresaOrigen)).FirstOrDefault(c => c.Score >= 70);
            return dup?.IdProspecto ?? 0;
        }

        public async Task<FusionResult> FusionarAsync(int dupId, int sobrevId, string usuario)
        {
            // The ids must be positive and different, which also blocks merging a record into
            // itself.
            if (dupId <= 0 || sobrevId <= 0 || dupId == sobrevId) return new FusionResult { Ok = false, Error = "Ids inválidos" };
            using var cn = _db.OpenConnection();
            if (cn.State != System.Data.ConnectionState.Open) cn.Open();
            var est = (await cn.QueryAsync<(int Id, string? Md5Registro, string? Md5Comercial, string? EstatusInterno)>(
                "SELECT Id, Md5Registro, Md5Comercial, EstatusInterno FROM Prospectos WHERE Id IN (@a,@b)",
                new { a = dupId, b = sobrevId })).ToList();
            var porId = est.ToDictionary(t => t.Item1, t => t.Item4);
            // Both records must exist in Prospectos, whatever their status.
            if (!porId.ContainsKey(dupId) || !porId.ContainsKey(sobrevId)) return new FusionResult { Ok = false, Error = "Registro no encontrado" };
            if (string.Equals(porId[dupId], "Winner", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(porId[sobrevId], "Winner", StringComparison.OrdinalIgnoreCase))
                return new FusionResult { Ok = false, Error = "Ya existe un Winner derivado de este prospecto; fusionar crearía conflicto con la sincronización WordPress↔CRM." };
            var mdDup = est.First(t => t.Item1 == dupId).Item3;
            var mdSob = est.First(t => t.Item1 == sobrevId).Item3;
            // Two records whose Md5Comercial values are both set and differ are refused; when
            // either one is blank, the merge continues.
            if (!string.IsNullOrWhiteSpace(mdDup) && !string.IsNullOrWhiteSpace(mdSob) && !string.Equals(mdDup, mdSob, StringComparison.OrdinalIgnoreCase))
                return new FusionResult { Ok = false, Error = "No pueden fusionarse dos espejos activos de sitios distintos" };
            // The duplicate's internal status is read before any change so the audit note can
            // record it.
            var estDup = est.First(t => t.Item1 == dupId).Item4 ?? "";
            using var tx = cn.BeginTransaction();
            try
            {
                var ids = new { dup = dupId, sobrev = sobrevId };
                // Ordering the pair gives the same lock name for A into B and B into A, so
                // opposite merges of one pair wait on each other. The lock belongs to the
                // transaction and is released on commit or rollback.
                var menor = Math.Min(dupId, sobrevId);
                var mayor = Math.Max(dupId, sobrevId);

                var bloqueo = await cn.ExecuteScalarAsync<int>(
                    "DECLARE @r int; EXEC @r = sp_getapplock @Resource=@res, @LockMode='Exclusive', @LockOwner='Transaction', @LockTimeout=10000; SELECT @r;",
                    new { res = $"dedup:{menor}:{mayor}" }, tx);
                // sp_getapplock returns a negative code when the lock is not granted within 10
                // seconds.
                if (bloqueo < 0) { try { tx.Rollback(); } catch { } return new FusionResult { Ok = false, Error = "Otra fusión de estos registros está en curso; intenta de nuevo." }; }

                // Any sale on either record stops the merge before any row is touched.
                var ventas = await cn.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM Ventas WHERE IdProspecto IN (@dup,@sobrev)", ids, tx);
                if (ventas > 0) { try { tx.Rollback(); } catch { } return new FusionResult { Ok = false, Error = "Ya existe un Winner derivado de este prospecto; fusionar crearía conflicto con la sincronización WordPress↔CRM." }; }

                await cn.ExecuteAsync(
                    "UPDATE t SET IdProspecto=@sobrev FROM Viajes t WHERE t.IdProspecto=@dup; UPDATE t SET IdCotizacion=@sobrev FROM Viajes t WHERE t.IdCotizacion=@dup",
                    ids, tx);

                // A relation moves to the survivor only when the survivor does not already have
                // the same pair. The final delete removes the duplicate's rows that were left
                // because they would have collided.
                await cn.ExecuteAsync(
                    "UPDATE r SET IdIzquierdo=@sobrev FROM TiendaProductosRelacionados r WHERE r.IdIzquierdo=@dup AND NOT EXISTS (SELECT 1 FROM TiendaProductosRelacionados q WHERE q.IdIzquierdo=@sobrev AND q.IdDerecho=r.IdDerecho); " +
                    "UPDATE r SET IdDerecho=@sobrev FROM TiendaProductosRelacionados r WHERE r.IdDerecho=@dup AND NOT EXISTS (SELECT 1 FROM TiendaProductosRelacionados q WHERE q.IdDerecho=@sobrev AND q.IdIzquierdo=r.IdIzquierdo); " +
                    "DELETE FROM TiendaProductosRelacionados WHERE IdIzquierdo=@dup OR IdDerecho=@dup",
                    ids, tx);

                // Each pair is a table and the column in it that holds a prospect id. Entries are
                // fixed strings, and they are the only text interpolated into the SQL below.
                var tablasFk = new[] { ("ProspectoNotas", "IdProspecto"),("ProspectoEventos", "IdProspecto"),("ProspectoArchivos", "IdProspecto"),("ProspectoAlertas", "IdProspecto"),("ProspectoIntercambios", "IdProspecto"),("ProspectoAsistentes", "IdProspecto"),("ProspectoRelaciones", "IdOrigen"),("ProspectoRelaciones", "IdDestino"),("OpsBookingsSync", "IdCrmProspecto"),("OpsLeadsSync", "IdProspecto"),("PiensaLeadMatches", "IdProspectoAprobado"),("ProspectoEmailMarketing", "IdProspecto"),("ProspectoGlobal", "IdProspecto"),("UsuariosAdmin", "IdProspecto"),("WaChatSesiones", "IdProspecto"),("WaMensajesProgramados", "IdProspectoDestino"),("FinalTrans3", "IdProspectoPropietario"),("MarketingMailList", "IdProspecto"),("HistorialEmail", "IdProspecto"),("HistorialTextos", "IdProspecto"),("HistorialWhatsapp","IdProspecto") };

                foreach (var (fkTabla, fkCol) in tablasFk)
                {
                    await cn.ExecuteAsync($"UPDATE t SET {fkCol}=@sobrev FROM {fkTabla} t WHERE t.{fkCol}=@dup", ids, tx);
                }

                // A required product moves unless the survivor already has one with the same
                // Nombre and SKU, where two null SKUs count as equal. The leftovers are then
                // deleted.
                await cn.ExecuteAsync(
                    "UPDATE r SET IdProspecto=@sobrev FROM TiendaProductosRequeridos r WHERE r.IdProspecto=@dup AND NOT EXISTS (SELECT 1 FROM TiendaProductosRequeridos q WHERE q.IdProspecto=@sobrev AND q.Nombre=r.Nombre AND (q.SKU=r.SKU OR (q.SKU IS NULL AND r.SKU IS NULL))); " +
                    "DELETE FROM TiendaProductosRequeridos WHERE IdProspecto=@dup",
                    ids, tx);

                // The note is added after the notes loop, so it belongs to the survivor either
                // way.
                await cn.ExecuteAsync(
                    "INSERT INTO ProspectoNotas(IdProspecto,Nota,Usuario,Fecha) VALUES(@sobrev,@nota,@usuario,SYSUTCDATETIME())"
                ,new { sobrev = sobrevId, nota = $"Registro {dupId} ({estDup}) absorbido y marcado obsoleto", usuario }, tx);

                // The duplicate is kept but marked -1, which hides it from later searches.
                await cn.ExecuteAsync("UPDATE Prospectos SET IdEstatus=-1 WHERE Id=@dup", ids, tx);

                // EstatusInterno is set only when it is null, so an existing status on the
                // survivor is kept.
                await cn.ExecuteAsync("UPDATE Prospectos SET EstatusInterno='Winner' WHERE Id=@idProsp AND EstatusInterno IS NULL",new { idProsp = sobrevId }, tx);

                // Nothing is saved until this commit; any exception above rolls back every step.
                tx.Commit();
                return new FusionResult { Ok = true, SobrevivienteId = sobrevId };
            }
            catch (Exception) { try { tx.Rollback(); } catch { } return new FusionResult { Ok = false, Error = "Error transaccional al fusionar — se revirtieron los cambios" }; }
        }

        private static string NormalizarCorreo(string? s) => string.IsNullOrWhiteSpace(s) ? "" : s!.Trim().ToLowerInvariant();
        private static string NormalizarRfc(string? s) => string.IsNullOrWhiteSpace(s) ? "" : s!.Trim().ToUpperInvariant();
        private static string NormalizarTelefono(string? s)
        {
            if (string.IsNullOrWhiteSpace(s)) return "";
            // Keeps only digits and then the last ten, so "+52 (55) 1234-5678" becomes
            // "525512345678" and then "5512345678".
            var d = new System.Text.RegularExpressions.Regex(@"\D").Replace(s, "");
            return d.Length > 10 ? d.Substring(d.Length - 10) : d;
        }
        /// <summary>
        /// Lowercases, strips accents and collapses whitespace, so "José  Pérez" and "jose perez"
        /// compare equal.
        /// </summary>
        private static string NormalizarNombre(string? s) => string.IsNullOrWhiteSpace(s) ? "" : new System.Text.RegularExpressions.Regex(@"\s+").Replace(QuitarAcentos(s.Trim().ToLowerInvariant()), " ");
        private static string NormalizarEmpresa(string? s)
        {
            if (string.IsNullOrWhiteSpace(s)) return "";
            var t = QuitarAcentos(s.Trim().ToLowerInvariant());
            // Common legal-form abbreviations and the articles de, la and el are blanked so they
            // do not affect comparison. Punctuation is then turned into spaces and runs of spaces
            // are collapsed.
            t = new System.Text.RegularExpressions.Regex(@"\b(s\.?\s?a\.?|c\.?\s?v\.?|s\.?\s?c\.?|de|la|el)\b").Replace(t, " ");
            t = new System.Text.RegularExpressions.Regex(@"[^a-z0-9]").Replace(t, " ");
            return new System.Text.RegularExpressions.Regex(@"\s+").Replace(t, " ").Trim();
        }
        private static string QuitarAcentos(string s)
        {
            var n = new StringBuilder();
            // FormD splits a letter such as "á" into "a" plus a combining mark; the marks are
            // dropped and the rest is recomposed.
            foreach (var c in s.Normalize(NormalizationForm.FormD)) if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) != System.Globalization.UnicodeCategory.NonSpacingMark) n.Append(c);
            return n.ToString().Normalize(NormalizationForm.FormC);
        }
    }
}
