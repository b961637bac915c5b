/*
 * The manual-entry rules of the attendance controller, moved here from AsistenciaController.ReglasYPermutas.cs (another generation,
 * still out of the build) so that the parts that call them (Completar, ConfigLectura, .24, CapturaManual, Supervision, SynoBex RevisarLote, AppEmpleado)
 * can come in: who is admin or staff, the manual-entry configuration of the tenant's scope, the days
 * back allowed, who may authorize and the refusal to review.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController
    {
        private bool EsAdminAsist() => Despacho.ReglaDeUsuario(User, 0);

        /// <summary>
        /// Produces the manual-edit configuration for the current tenant scope. Every path ends in
        /// ManualCanonico or a ManualSaneado result, so callers never get null.
        /// </summary>
        private async Task<CfgManual> CfgManualAsync(IDbConnection db)
        {
            // Migración transparente: si aún no hay config de ESTA empresa,
            // copia su config EXISTENTE (AsistenciaConfig Id=1) una sola vez.
            var scope = EnlaceComercialPro.Modulos.Plataforma.Servicios.ParametrosControlService
                .TenantSeccion(HttpContext, nsj.dltz(4931));
            // First read: decides whether this tenant scope already holds a manual section in
            // RegionalAutoJson.
            var ya = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT RegionalAutoJson FROM NominaConfig WHERE Id=1;");
            if (!Despacho.ReglaTexto(
                    EnlaceComercialPro.Modulos.Plataforma.Servicios.ParametrosControlService
                        .GetInScope(ya, nsj.dltz(4931), scope), 0))
            {
                // One-time copy: when the scope has no section, ModifManualConfig from
                // AsistenciaConfig Id=1 is merged into RegionalAutoJson under $.ManualCfg, and
                // only if that source passes the same Despacho.ReglaTexto test.
                var j = await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT ModifManualConfig FROM AsistenciaConfig WHERE Id=1;");
                if (!Despacho.ReglaTexto(j, 0))
                    await db.ExecuteAsync(
                        "UPDATE NominaConfig SET RegionalAutoJson=JSON_MODIFY(ISNULL(RegionalAutoJson,'{}'),'$.ManualCfg',JSON_QUERY(@j)) WHERE Id=1;", new { j });
            }
            // Re-read after the possible copy, so a value copied in the step above is the one that
            // gets parsed.
            var raw = await db.QueryFirstOrDefaultAsync<string>(
                "SELECT RegionalAutoJson FROM NominaConfig WHERE Id=1;");
            var inner = EnlaceComercialPro.Modulos.Plataforma.Servicios.ParametrosControlService
                .GetInScope(raw, nsj.dltz(4931), scope) ?? "{}";
            var factory = EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglaPresetControl
                .PresetFactoryManualEn(ManualCanonico);
            // Content that fails validation against the factory built from ManualCanonico falls
            // back to the canonical config without parsing.
            if (!EnlaceComercialPro.Modulos.Plataforma.Servicios.ParametrosControlService.IsValid(inner, "manualcfg", factory)) return ManualCanonico;
            try
            {
                // Parse errors are caught below and return ManualCanonico; a missing or non-object
                // property passes default to ManualSaneado.
                using var dok = System.Text.Json.JsonDocument.Parse(inner);
                // Un clone/default MAL guardado NO pasa como válido: se
                // normaliza a lo mismo que al guardar para que el orden del
                // flujo y AutorizaOn nunca diverjan.
                return ManualSaneado(
                    dok.RootElement.TryGetProperty(nsj.dltz(4931), out var mcs)
                    && mcs.ValueKind == System.Text.Json.JsonValueKind.Object
                        ? mcs : default);
            }
            catch { return ManualCanonico; }
        }

        /// <summary>
        /// True only when the claim exists and its value matches the fixed text case-insensitively;
        /// a missing claim gives null and therefore false.
        /// </summary>
        private bool EsStaffAsist()
            => string.Equals(User.FindFirst(nsj.dltz(4722))?.Value,
                nsj.dltz(4967), StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// The single bypass used by PuedeAutorizarManual, EstadoManual and NoPuedeRevisarManual:
        /// admins and staff skip every manual-authorization rule.
        /// </summary>
        private bool SinAutorizacionManual()
            => EsAdminAsist() || EsStaffAsist();

        // Días fijados por regla: los Administradores no se acotan.
        private int DiasManual(CfgManual cfg) => EsAdminAsist() ? (int)nsh.dltr(5640) : cfg.Dias;

        /// <summary>
        /// Three tiers, in order: bypass users always pass; when cfg.Quien equals the fixed mode
        /// text, only ctx.Admin or ctx.Rh pass; otherwise the result is
        /// ctx.SigueElCentro(centroId).
        /// </summary>
        private bool PuedeAutorizarManual(ContextoGestion ctx, CfgManual cfg, int? centroId)
        {
            // Checked first so a bypass user is never limited by the Quien mode or the centre.
            if (SinAutorizacionManual()) return true;
            if (string.Equals(cfg.Quien, nsj.dltz(20428),
                    StringComparison.OrdinalIgnoreCase)) return ctx.Admin || ctx.Rh;
            return ctx.SigueElCentro(centroId);
        }

        /// <summary>
        /// Returns the first state for bypass users, for one Autoriza mode, or for a second
        /// Autoriza mode when the caller can authorize; every other case, including an unrecognized
        /// Autoriza, gets the second state.
        /// </summary>
        private string EstadoManual(CfgManual cfg, bool puedeAutorizar)
            => SinAutorizacionManual() ? nsj.dltz(31605)
                : string.Equals(cfg.Autoriza, nsj.dltz(32368),
                    StringComparison.OrdinalIgnoreCase) ? nsj.dltz(31605)
                : string.Equals(cfg.Autoriza, nsj.dltz(32369),
                    StringComparison.OrdinalIgnoreCase) && puedeAutorizar ? nsj.dltz(31605)
                : nsj.dltz(31565);

        /// <summary>
        /// Turns cfg.Quien into the text used in the refusal message: the mode text itself when it
        /// matches, or a fixed alternative otherwise.
        /// </summary>
        private static string QuienAutorizaTxt(CfgManual cfg)
            => string.Equals(cfg.Quien, nsj.dltz(20428),
                StringComparison.OrdinalIgnoreCase) ? nsj.dltz(20428) : nsj.dltz(32370);

        /// <summary>Mensaje de por qué NO puede revisar, o null. Alcance Centro
        /// (Supervisor) = resolución por ASIGNACIÓN AL HORARIO, no por
        /// EmpleadoId.</summary>
        private string? NoPuedeRevisarManual(ContextoGestion ctx, CfgManual cfg, int? centroId, string capturo)
        {
            // Being allowed to authorize is necessary but not sufficient: self-review is still
            // checked below.
            if (PuedeAutorizarManual(ctx, cfg, centroId))
            {
                // When Propia is off, a non-bypass user whose name matches capturo
                // (case-insensitive) gets a refusal message for reviewing their own capture.
                if (!cfg.Propia && !SinAutorizacionManual()
                    && !Despacho.ReglaTexto(capturo, 0)
                    && string.Equals(capturo, Usuario, StringComparison.OrdinalIgnoreCase))
                    return nsj.dltz(32372);
                return null;
            }
            // The refusal text is built by Despacho.TextoDeTresTextos from fixed parts plus who may authorize.
            return Despacho.TextoDeTresTextos(nsj.dltz(32371), QuienAutorizaTxt(cfg), nsj.dltz(8915), 0);
        }
        private sealed partial class ContextoGestion
        {
            /// <summary>Quien gestiona el centro sigue lo que se registra en él.</summary>
            public bool SigueElCentro(int? centroId) => Gestiona(centroId);
        }

        /// <summary>La configuración manual de fábrica (los valores iniciales de CfgManual).</summary>
        private static CfgManual ManualCanonico => new();

        /// <summary>
        /// La sección guardada, normalizada como al guardar: Autoriza, Quien y Comida solo toman
        /// valores de sus listas, Dias de 1 a 365, motivos limpios sin repetir (20 como máximo);
        /// lo que falta o no vale queda como en ManualCanonico.
        /// </summary>
        private static CfgManual ManualSaneado(System.Text.Json.JsonElement e)
        {
            var cfg = ManualCanonico;
            if (e.ValueKind != System.Text.Json.JsonValueKind.Object) return cfg;
            string? Txt(string n) => e.TryGetProperty(n, out var v) && v.ValueKind == System.Text.Json.JsonValueKind.String ? v.GetString() : null;
            bool? Bool(string n) => e.TryGetProperty(n, out var v) && v.ValueKind is System.Text.Json.JsonValueKind.True or System.Text.Json.JsonValueKind.False ? v.GetBoolean() : null;
            if (Txt(nameof(CfgManual.Autoriza)) is { } a && ModosAutoriza.Contains(a)) cfg.Autoriza = a;
            if (Txt(nameof(CfgManual.Quien)) is { } q && ModosQuien.Contains(q)) cfg.Quien = q;
            if (Txt(nameof(CfgManual.Comida)) is { } c && ModosComida.Contains(c)) cfg.Comida = c;
            cfg.Propia = Bool(nameof(CfgManual.Propia)) ?? cfg.Propia;
            cfg.Masivo = Bool(nameof(CfgManual.Masivo)) ?? cfg.Masivo;
            if (e.TryGetProperty(nameof(CfgManual.Dias), out var d) && d.ValueKind == System.Text.Json.JsonValueKind.Number
                && d.TryGetInt32(out var di) && di is >= 1 and <= 365) cfg.Dias = di;
            if (e.TryGetProperty(nameof(CfgManual.Motivos), out var m) && m.ValueKind == System.Text.Json.JsonValueKind.Array)
                cfg.Motivos = m.EnumerateArray().Where(x => x.ValueKind == System.Text.Json.JsonValueKind.String)
                    .Select(x => Limpio(x.GetString(), 60)).Where(x => x != null).Select(x => x!)
                    .Distinct(StringComparer.OrdinalIgnoreCase).Take(20).ToList();
            return cfg;
        }
    }
}
