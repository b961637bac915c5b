/*
 * Builds a per-person reconciliation table from HR records, social-security movements (plus an
 * optional emission file) and accounting employees with payslip dates. CalcularAsync loads each
 * source in turn through ExpedientesAsync, ImssAsync, ContalinkAsync and PagosAsync on the same
 * connection. It then passes them to Evaluar, which matches people by NSS and then by CURP and
 * lets its local Revisar attach findings to every row. ImportarContalinkAsync is the separate
 * write path: it parses exported employee and payslip JSON, removes duplicates, and writes
 * everything inside one transaction.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>
/// Conciliación de personal entre el portal, el IMSS y Contalink. En cada discrepancia
/// se registra un hallazgo con su prioridad y la acción que corresponde.
/// </summary>
public static class SincroniaPersonal
{
    /// <summary>
    /// Uppercases the text and decomposes it with FormD so accented letters split into a base
    /// letter plus marks. It then turns every other non-letter or non-digit into a space, collapses
    /// whitespace runs and trims. For example, "José-Luis  " becomes "JOSE LUIS", and null becomes
    /// "".
    /// </summary>
    public static string Norm(string? s)
    {
        s = (s ?? "").ToUpperInvariant().Normalize(System.Text.NormalizationForm.FormD);
        var sb = new System.Text.StringBuilder();
        foreach (var ch in s)
        {
            // After FormD, an accented letter is a base letter followed by a NonSpacingMark.
            // Skipping the mark keeps only the base letter.
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark)
                sb.Append(char.IsLetterOrDigit(ch) ? ch : ' ');
        }
        return System.Text.RegularExpressions.Regex.Replace(sb.ToString(), @"\s+", " ").Trim();
    }

    /// <summary>
    /// Formats any nullable date with one fixed format; null yields "", so row fields and finding
    /// texts never contain null. Every date source uses it, not only accounting dates.
    /// </summary>
    private static string ContalinkFecha(System.DateTime? d) => d?.ToString(nsj.dltz(3080)) ?? "";

    /// <summary>
    /// Trims the value and maps empty text, or text starting with a fixed prefix, to null. This
    /// lets the ?? chains in Revisar skip blank or placeholder values and fall through to the next
    /// source.
    /// </summary>
    private static string? AlNulo(string? d)
    {
        d = d?.Trim();
        return string.IsNullOrEmpty(d) || d.StartsWith(nsj.dltz(10617)) ? null : d;
    }

    /// <summary>
    /// Keeps only letters and digits and uppercases them. It returns null when the key is too short
    /// or made entirely of one fixed character, so only meaningful keys reach the
    /// employer-registration comparison. Empty input always gives null.
    /// </summary>
    private static string? ClaveContable(string? r)
    {
        var t = new string((r ?? "").Where(char.IsLetterOrDigit).ToArray()).ToUpperInvariant();
        return t.Length >= (int)nsh.dltr(18) && !t.All(ch => ch == (int)nsh.dltr(1353)) ? t : null;
    }

    /// <summary>
    /// Cruza tres orígenes y devuelve una fila por persona, en las tres direcciones.
    /// </summary>
    public static List<SincFila> Evaluar(
        IReadOnlyList<SincExpediente> exp,
        IReadOnlyDictionary<string, SincImss> imss,
        IReadOnlyList<SincContalink> contalink,
        IReadOnlyDictionary<string, DateTime> ultimoPagoPorCurp,
        DateTime? ultimaNomina,
        DateTime hoy)
    {
        // Los registros sin NSS se cruzan además por CURP.
        var clPorNss = (contalink ?? System.Array.Empty<SincContalink>())
            .Where(c => c.Nss.Length > 0).GroupBy(c => c.Nss).ToDictionary(g => g.Key, g => g.OrderByDescending(x => x.Activo).First());
        // Same index as clPorNss but keyed by CURP. When several accounting records share a key,
        // OrderByDescending(Activo) puts true first, so the active record wins the tie.
        var clPorCurp = (contalink ?? System.Array.Empty<SincContalink>())
            .Where(c => c.Curp.Length > 0).GroupBy(c => c.Curp).ToDictionary(g => g.Key, g => g.OrderByDescending(x => x.Activo).First());
        // Accounting records already matched to an HR record. The second pass looks only at
        // records not in this set.
        var usadosCl = new HashSet<SincContalink>();
        // Every NSS already shown in a row, so the social-security pass does not add a second row
        // for the same person.
        var usadosNss = new HashSet<string>();
        // Separates "no accounting data loaded" from "person missing in accounting". When false,
        // the row shows a different status and every accounting-based finding is suppressed.
        bool hayCl = contalink != null && contalink.Count > 0;

        var filas = new List<SincFila>();

        foreach (var e in exp)
        {
            imss.TryGetValue(e.Nss, out var s);

            SincContalink? c = null;
            // NSS is tried first and CURP is the fallback. An empty NSS is never looked up, so
            // records without NSS can still match by CURP.
            if (e.Nss.Length > 0) clPorNss.TryGetValue(e.Nss, out c);
            if (c == null && e.Curp.Length > 0) clPorCurp.TryGetValue(e.Curp, out c);
            if (c != null) usadosCl.Add(c);
            if (e.Nss.Length > 0) usadosNss.Add(e.Nss);

            // Clave falls back to CURP when NSS is empty. ImssFecha shows the last registration
            // when the entry is current and the last termination otherwise. The CPQ department and
            // shift are shown only when the CPQ record is linked.
            var f = new SincFila
            {
                Clave = e.Nss.Length > 0 ? e.Nss : e.Curp,
                ExpedienteId = e.Id,
                Nombre = e.Nombre,
                Nss = e.Nss,
                Planta = e.Planta,
                Portal = e.Estatus,
                Imss = s == null ? nsj.dltz(20070) : s.Vigente ? nsj.dltz(3842) : nsj.dltz(6642),
                ImssFecha = s == null ? "" : ContalinkFecha(s.Vigente ? s.UltimaAlta : s.UltimaBaja),
                Contalink = !hayCl ? nsj.dltz(20073) : c == null ? nsj.dltz(20072) : c.Activo ? nsj.dltz(12995) : nsj.dltz(20071),
                ContalinkDepto = c?.Departamento ?? "",
                Sdi = e.Sdi,
                SalarioImss = s?.SalarioEmision,
                Turno = e.Turno,
                Departamento = e.Departamento,
                CpqDepto = e.CpqLigado ? e.CpqDepto.Trim() : "",
                CpqTurno = e.CpqLigado ? e.CpqTurno.Trim() : "",
                Cpq = !e.CpqHay ? "" : !e.CpqLigado ? nsj.dltz(20075) : e.CpqEstado == nsj.dltz(20074) ? nsj.dltz(6642) : nsj.dltz(12995),
            };
            // Revisar runs after the row exists because it writes both UltimoPago and the findings
            // into this same object.
            Revisar(f, e, s, c);
            filas.Add(f);
        }

        // Activos en Contalink sin expediente.
        foreach (var c in (contalink ?? System.Array.Empty<SincContalink>()).Where(x => !usadosCl.Contains(x) && x.Activo))
        {
            // Only active, unmatched accounting records get a row here. Inactive leftovers produce
            // no row at all.
            imss.TryGetValue(c.Nss, out var s);
            // Recording this NSS keeps the third pass from repeating the person as a
            // social-security-only row.
            usadosNss.Add(c.Nss);

            // Accounting-only rows have no ExpedienteId, and Planta is filled from the accounting
            // department.
            var f = new SincFila
            {
                Clave = c.Nss.Length > 0 ? c.Nss : c.Curp,
                Nombre = c.Nombre,
                Nss = c.Nss,
                Planta = c.Departamento,
                Portal = nsj.dltz(20076),
                Imss = s == null ? nsj.dltz(20070) : s.Vigente ? nsj.dltz(3842) : nsj.dltz(6642),
                ImssFecha = s == null ? "" : ContalinkFecha(s.Vigente ? s.UltimaAlta : s.UltimaBaja),
                Contalink = nsj.dltz(12995),
                ContalinkDepto = c.Departamento,
                SalarioImss = s?.SalarioEmision,
            };
            // With e null, activo is false, so only checks driven by social security or accounting
            // can fire.
            Revisar(f, null, s, c);
            filas.Add(f);
        }

        // Personal vigente en el IMSS que no está en ninguno de los dos.
        foreach (var s in imss.Values.Where(x => x.Vigente && !usadosNss.Contains(x.Nss)))
        {
            // Third pass: current social-security entries whose NSS appeared in no earlier row.
            // Accounting status reads as missing only when accounting data was loaded.
            var f = new SincFila
            {
                Clave = s.Nss,
                Nombre = s.Nombre,
                Nss = s.Nss,
                Portal = nsj.dltz(20076),
                Imss = nsj.dltz(3842),
                ImssFecha = ContalinkFecha(s.UltimaAlta),
                Contalink = hayCl ? nsj.dltz(20072) : nsj.dltz(20073),
                SalarioImss = s.SalarioEmision,
            };
            // Both e and c are null, so findings come only from social-security data and the
            // no-HR-record check.
            Revisar(f, null, s, null);
            filas.Add(f);
        }

        // Rows are sorted by the numeric rank Prioridad gives their Prioridad value; unknown
        // values rank 3 and go last. Ties are sorted by name.
        return filas.OrderBy(f => Prioridad(f.Prioridad)).ThenBy(f => f.Nombre).ToList();

        // Shares hayCl, ultimoPagoPorCurp and ultimaNomina from Evaluar. Each check is
        // independent, so one row can collect several findings, each with a priority, code, text
        // and suggested action.
        void Revisar(SincFila f, SincExpediente? e, SincImss? i, SincContalink? c)
        {
            void Hallazgo(string p, string cod, string t, string a) =>
                f.Hallazgos.Add(new SincHallazgo { Prioridad = p, Codigo = cod, Texto = t, Accion = a });

            // Only an HR record with one specific status counts as active. Accounting-only and
            // social-security-only rows always have activo false.
            bool activo = e != null && e.Estatus == nsj.dltz(12995);
            DateTime? ultimoPago = null;
            // CURP comes from the HR record first, then accounting. Social-security-only rows have
            // no CURP, so ultimoPago stays null and UltimoPago is "".
            var curp = (e != null && e.Curp.Length > 0 ? e.Curp : null) ?? c?.Curp ?? "";
            if (curp.Length > 0 && ultimoPagoPorCurp.TryGetValue(curp, out var pago))
                ultimoPago = pago;
            f.UltimoPago = ContalinkFecha(ultimoPago);

            // Not current in social security but still active in HR and/or accounting. The
            // inserted phrase differs when both, only HR, or only accounting are active.
            if (i != null && !i.Vigente && (activo || c?.Activo == true))
                Hallazgo(nsj.dltz(6644), nsj.dltz(20093),
                    $"{nsj.dltz(20094)}{ContalinkFecha(i.UltimaBaja)}{nsj.dltz(20095)}{(activo && c?.Activo == true ? nsj.dltz(20098) : activo ? nsj.dltz(20097) : nsj.dltz(20096))}{nsj.dltz(8915)}",
                    nsj.dltz(20099));

            // Current in social security, while the HR status equals the value Evaluar also shows
            // for a non-current social-security entry, and accounting is not active.
            if (i != null && i.Vigente && e != null && e.Estatus == nsj.dltz(6642) && c?.Activo != true)
                Hallazgo(nsj.dltz(6644), nsj.dltz(20100),
                    $"{nsj.dltz(20101)}{(c != null ? nsj.dltz(20102) : "")}{nsj.dltz(20103)}{ContalinkFecha(i.UltimaAlta)}{nsj.dltz(20104)}",
                    nsj.dltz(20105));

            // Raised only when accounting data exists. The termination-date fragment is added to
            // the text only when FechaTermino has a value.
            if (hayCl && c != null && !c.Activo && activo && i?.Vigente == true)
                Hallazgo(nsj.dltz(6644), nsj.dltz(20106),
                    string.Concat(nsj.dltz(20107), c.FechaTermino.HasValue ? string.Concat(nsj.dltz(20108), ContalinkFecha(c.FechaTermino), nsj.dltz(8764)) : "", nsj.dltz(20109)),
                    nsj.dltz(20110));

            // Active HR record with no accounting match; skipped entirely when no accounting data
            // was loaded.
            if (hayCl && c == null && e != null && activo)
                Hallazgo(nsj.dltz(6644), nsj.dltz(20111), nsj.dltz(20112), nsj.dltz(20113));

            // Active in accounting while the HR record carries the same status checked above. The
            // HR Baja date is included in the text.
            if (hayCl && c != null && c.Activo && e != null && e.Estatus == nsj.dltz(6642))
                Hallazgo(nsj.dltz(6645), nsj.dltz(20114), string.Concat(nsj.dltz(20115), ContalinkFecha(e.Baja), nsj.dltz(20116)), nsj.dltz(20117));

            // Runs for anyone active in HR or accounting unless social security positively shows
            // them as not current; a missing entry counts as current through ?? true. Requires at
            // least one payslip date overall.
            if ((activo || c?.Activo == true) && (i?.Vigente ?? true) && ultimaNomina.HasValue)
            {
                // Prefers the social-security registration date over the HR hire date.
                var alta = i?.UltimaAlta ?? e?.Ingreso;
                // The latest payroll date moved by a fixed number of days. Anyone registered on or
                // after this limit is exempt from both pay checks below.
                var limiteAlta = ultimaNomina.Value.AddDays(System.BitConverter.Int64BitsToDouble(nsh.dltr(5442)));
                if (!ultimoPago.HasValue && alta.HasValue && alta.Value < limiteAlta)
                    Hallazgo(nsj.dltz(6644), nsj.dltz(20118), string.Concat(nsj.dltz(20119), ContalinkFecha(alta), nsj.dltz(20120)), nsj.dltz(20121));

                // The last payslip falls before a second offset from the latest payroll. Severity
                // depends on the gap: if the latest payroll is day 30 and the last payslip day 10,
                // dias is 20 and is compared with a threshold to pick the higher or lower
                // priority.
                if (ultimoPago.HasValue
                    && ultimoPago.Value < ultimaNomina.Value.AddDays(System.BitConverter.Int64BitsToDouble(nsh.dltr(5541)))
                    && (!alta.HasValue || alta.Value < limiteAlta))
                {
                    // The gap is measured to the latest payroll of the whole company, not to
                    // today.
                    var dias = (ultimaNomina.Value - ultimoPago.Value).TotalDays;
                    Hallazgo(dias > System.BitConverter.Int64BitsToDouble(nsh.dltr(5504)) ? nsj.dltz(6644) : nsj.dltz(6645), nsj.dltz(20122),
                        $"{nsj.dltz(20123)}{ContalinkFecha(ultimaNomina)}{nsj.dltz(20124)}{ContalinkFecha(ultimoPago)}{nsj.dltz(8915)}",
                        nsj.dltz(20125));
                }
            }

            // Paid after the social-security termination. despues is the number of days from
            // termination to the last payslip and is negative when the payment came first; (int)
            // truncates it for the message.
            if (i != null && !i.Vigente && i.UltimaBaja.HasValue && ultimoPago.HasValue)
            {
                var despues = (ultimoPago.Value - i.UltimaBaja.Value).TotalDays;
                if (despues > System.BitConverter.Int64BitsToDouble(nsh.dltr(4077)))
                    Hallazgo(nsj.dltz(6644), nsj.dltz(20126),
                        $"{nsj.dltz(20127)}{ContalinkFecha(ultimoPago)}{nsj.dltz(3701)}{(int)despues}{nsj.dltz(20128)}{ContalinkFecha(i.UltimaBaja)}{nsj.dltz(9085)}",
                        nsj.dltz(20129));
            }

            // Compared only when accounting has a department. The HR side uses the linked CPQ
            // department and falls back to the HR department, both filtered through AlNulo. Both
            // sides are compared after the same Despacho.RecortarTexto call.
            if (e != null && c != null && c.Departamento.Length > 0)
            {
                var depto = AlNulo(e.CpqLigado ? e.CpqDepto : "") ?? AlNulo(e.Departamento);
                if (depto != null && Despacho.RecortarTexto(c.Departamento, (int)nsh.dltr(5468)) != Despacho.RecortarTexto(depto, (int)nsh.dltr(5468)))
                    Hallazgo(nsj.dltz(6645), nsj.dltz(20130),
                        $"{nsj.dltz(20131)}{c.Departamento}{nsj.dltz(20132)}{(e.CpqLigado && AlNulo(e.CpqDepto) != null ? nsj.dltz(20134) : nsj.dltz(20133))}{nsj.dltz(4863)}{depto}{nsj.dltz(8915)}",
                        nsj.dltz(20135));
            }

            // activo is true only when e is not null, which the e! relies on. Differences of 1 or
            // less are ignored: SDI 500.00 against emission 500.80 gives no finding, while 498.50
            // (gap 1.50, lower) gives the higher-ranked priority.
            if (activo && i != null && i.SalarioEmision.HasValue && e!.Sdi > decimal.Zero
                && Math.Abs(i.SalarioEmision.Value - e.Sdi) > decimal.One)
            {
                // menor chooses both the priority and the suggested action.
                bool menor = i.SalarioEmision.Value < e.Sdi;
                Hallazgo(menor ? nsj.dltz(6644) : nsj.dltz(6645), nsj.dltz(20136),
                    $"{nsj.dltz(20137)}{e.Sdi.ToString(nsj.dltz(3048))}{nsj.dltz(20138)}{i.SalarioEmision.Value.ToString(nsj.dltz(3048))}{nsj.dltz(8915)}",
                    menor ? nsj.dltz(20140) : nsj.dltz(20139));
            }

            // Data-quality checks that apply only to active HR records.
            if (activo)
            {
                // A missing shift and a shift belonging to another center exclude each other; only
                // one can be reported.
                if (e!.Turno.Length == 0)
                    Hallazgo(nsj.dltz(6645), nsj.dltz(19424), nsj.dltz(20141), nsj.dltz(20142));
                else if (e.TurnoOtroCentro)
                    Hallazgo(nsj.dltz(6645), nsj.dltz(20143), string.Concat(nsj.dltz(20144), e.Turno, nsj.dltz(20145)), nsj.dltz(20146));

                if (e.Planta.Length == 0)
                    Hallazgo(nsj.dltz(6645), nsj.dltz(19422), nsj.dltz(20147), nsj.dltz(20148));

                // A missing HR department is flagged only when there is no CPQ data; otherwise the
                // CPQ checks below cover departments.
                if (!e.CpqHay && AlNulo(e.Departamento) == null)
                    Hallazgo(nsj.dltz(6646), nsj.dltz(20149), nsj.dltz(20150), nsj.dltz(20151));

                if (e.CpqHay)
                {
                    // CPQ data exists but is not linked. The text includes the payroll code when
                    // one is known.
                    if (!e.CpqLigado)
                    {
                        Hallazgo(nsj.dltz(6646), nsj.dltz(20152),
                            e.CodigoNomina.Length == 0 ? nsj.dltz(20155) : string.Concat(nsj.dltz(20153), e.CodigoNomina, nsj.dltz(20154)),
                            nsj.dltz(20156));
                    }
                    else
                    {
                        // Same CpqEstado value that Evaluar maps into the row's Cpq column.
                        if (e.CpqEstado == nsj.dltz(20074))
                            Hallazgo(nsj.dltz(6645), nsj.dltz(20157), nsj.dltz(20158), nsj.dltz(20159));

                        // A blank or placeholder-prefixed CPQ department becomes its own finding
                        // and is never compared.
                        var cpqDepto = e.CpqDepto.Trim();
                        if (cpqDepto.Length == 0 || cpqDepto.StartsWith(nsj.dltz(10617)))
                        {
                            Hallazgo(nsj.dltz(6645), nsj.dltz(20160), nsj.dltz(20161), nsj.dltz(20162));
                        }
                        else
                        {
                            // Mismatch between the CPQ department and the HR department, compared
                            // after the same Despacho.RecortarTexto call.
                            var deptoPortal = AlNulo(e.Departamento);
                            if (deptoPortal != null && Despacho.RecortarTexto(cpqDepto, (int)nsh.dltr(5468)) != Despacho.RecortarTexto(deptoPortal, (int)nsh.dltr(5468)))
                                Hallazgo(nsj.dltz(6646), nsj.dltz(20163),
                                    $"{nsj.dltz(20164)}{cpqDepto}{nsj.dltz(20165)}{deptoPortal}{nsj.dltz(8915)}",
                                    nsj.dltz(20166));
                        }

                        // Compared only when both sides give valid keys. Normalization makes
                        // "A1-23 " equal "A123".
                        var regCentro = ClaveContable(e.RegPatCentro);
                        if (regCentro != null)
                        {
                            var regCpq = ClaveContable(e.CpqRegPat);
                            if (regCpq != null && regCentro != regCpq)
                                Hallazgo(nsj.dltz(6645), nsj.dltz(20167),
                                    $"{nsj.dltz(20168)}{e.Planta}{nsj.dltz(20169)}{regCentro}{nsj.dltz(20170)}{regCpq}{nsj.dltz(8915)}",
                                    nsj.dltz(20171));
                        }

                        // A missing CPQ shift is reported first. Otherwise, a night shift whose
                        // CPQ workday type has one specific value is flagged.
                        if (e.CpqTurno.Trim().Length == 0)
                            Hallazgo(nsj.dltz(6646), nsj.dltz(20172), nsj.dltz(20173), nsj.dltz(20174));
                        else if (e.TurnoNocturno && e.CpqJornada.Trim() == nsj.dltz(11783))
                            Hallazgo(nsj.dltz(6645), nsj.dltz(20175),
                                $"{nsj.dltz(20176)}{e.Turno}{nsj.dltz(20177)}{e.CpqTurno.Trim()}{nsj.dltz(20178)}",
                                nsj.dltz(20179));
                    }
                }
            }

            if (i != null)
            {
                // Each pending rejection becomes its own finding, with the rejection text
                // appended.
                foreach (var rechazo in i.RechazosPendientes)
                    Hallazgo(nsj.dltz(6644), nsj.dltz(11951), nsj.dltz(20180) + rechazo, nsj.dltz(20181));
            }

            // Any row without an HR record that is active in accounting or current in social
            // security; the opening phrase names the source.
            if (e == null && (c?.Activo == true || i?.Vigente == true))
                Hallazgo(nsj.dltz(6645), nsj.dltz(20182),
                    (c?.Activo == true ? nsj.dltz(20184) : nsj.dltz(20183)) + nsj.dltz(20185),
                    nsj.dltz(20186));
        }
    }

    /// <summary>
    /// The first query returns four 0/1 flags that choose which optional columns and joins are
    /// appended to the base SELECT. Item3 and Item4 matter only when Item2 is 1, and Item4 adds
    /// both a column and joins. Dapper maps result columns to SincExpediente by name.
    /// </summary>
    public static async Task<List<SincExpediente>> ExpedientesAsync(SqlConnection db)
    {
        var hay = await db.QueryFirstAsync<(int, int, int, int)>(
            $"{nsj.dltz(20189)}{Despacho.RecortarTexto(nsj.dltz(19778), (int)nsh.dltr(5686))}{nsj.dltz(20190)}{Despacho.RecortarTexto(nsj.dltz(20191), (int)nsh.dltr(5686))}{nsj.dltz(20190)}{Despacho.RecortarTexto(nsj.dltz(20192), (int)nsh.dltr(5686))}{nsj.dltz(20193)}{Despacho.ConcatenarTexto(nsj.dltz(20192), nsj.dltz(20194), (int)nsh.dltr(47))}{nsj.dltz(20195)}{Despacho.RecortarTexto(nsj.dltz(20196), (int)nsh.dltr(5686))}{nsj.dltz(20190)}{Despacho.ConcatenarTexto(nsj.dltz(19778), nsj.dltz(20197), (int)nsh.dltr(47))}{nsj.dltz(20198)}");

        var columnas1 = hay.Item1 == 1 ? nsj.dltz(20199) : "";
        var uniones1 = hay.Item1 == 1 ? nsj.dltz(20200) : "";
        var columnas2 = hay.Item2 == 1
            ? string.Concat(nsj.dltz(20201), hay.Item3 == 1 ? nsj.dltz(20202) : nsj.dltz(8805), nsj.dltz(20203), hay.Item4 == 1 ? nsj.dltz(20204) : "")
            : "";
        var uniones2 = hay.Item2 == 1
            ? string.Concat(nsj.dltz(20205), hay.Item4 == 1 ? nsj.dltz(20206) : "", nsj.dltz(20207), hay.Item4 == 1 ? nsj.dltz(20208) : "")
            : "";

        var sql = $"{nsj.dltz(20209)}{columnas1}{columnas2}{nsj.dltz(20210)}{uniones1}{uniones2}";
        return (await db.QueryAsync<SincExpediente>(sql)).ToList();
    }

    public static async Task<(Dictionary<string, SincImss> Imss, string? UltimoLoteIdse, string? Emision)> ImssAsync(SqlConnection db)
    {
        List<MovimientoConstancia> movimientos = await Despacho.MovimientosConstanciaAsync(db, 0);
        var porNss = new Dictionary<string, SincImss>();

        // Builds one SincImss per NSS from that person's movements.
        foreach (var g in movimientos.GroupBy(m => m.Nss))
        {
            // Only accepted, dated movements are ordered, by Fecha and then Recepcion. The last
            // one decides Vigente: it is current unless that movement has the type UltimaBaja also
            // looks for.
            var aceptados = g.Where(m => !m.Rechazado && m.Fecha.HasValue)
                .OrderBy(m => m.Fecha).ThenBy(m => m.Recepcion).ToList();
            // ultimo is null when every movement was rejected or undated. Vigente then keeps its
            // default, and Nombre comes from the first movement.
            var ultimo = aceptados.LastOrDefault();

            var s = new SincImss { Nss = g.Key, Nombre = (ultimo ?? g.First()).Nombre };
            if (ultimo != null)
                s.Vigente = ultimo.Tipo != nsj.dltz(11784);

            // UltimaAlta is the latest accepted movement of either of two registration types.
            // UltimaBaja and CausaBaja come from the latest termination-type movement.
            s.UltimaAlta = aceptados.LastOrDefault(m => m.Tipo == nsj.dltz(11789) || m.Tipo == nsj.dltz(11783))?.Fecha;
            var baja = aceptados.LastOrDefault(m => m.Tipo == nsj.dltz(11784));
            s.UltimaBaja = baja?.Fecha;
            s.CausaBaja = baja?.CausaBaja ?? "";

            foreach (var r in g.Where(m => m.Rechazado))
            {
                // A rejection is cleared by an accepted movement of the same type received at or
                // after it. A rejection received at time 1 and accepted at time 2 is cleared. If
                // either Recepcion is null the comparison is false, so such rejections stay
                // pending.
                if (!aceptados.Any(m => m.Tipo == r.Tipo && m.Recepcion >= r.Recepcion))
                {
                    // Chooses a label from the rejected type, with a default for any other type.
                    var tipo = r.Tipo == nsj.dltz(11784) ? nsj.dltz(8522)
                        : r.Tipo == nsj.dltz(19059) ? nsj.dltz(20220)
                        : nsj.dltz(19925);
                    s.RechazosPendientes.Add($"{tipo}{nsj.dltz(20221)}{r.Lote}{nsj.dltz(4863)}{r.ErrorImss}");
                }
            }

            // An NSS is kept only with an accepted dated movement or at least one pending
            // rejection.
            if (ultimo != null || s.RechazosPendientes.Count != 0)
                porNss[g.Key] = s;
        }

        // DefaultIfEmpty yields DateTime.MinValue when no movement has a reception time, which
        // leaves ultimoLote null.
        var ultimaRecepcion = movimientos.Where(m => m.Recepcion.HasValue).Select(m => m.Recepcion!.Value).DefaultIfEmpty().Max();
        string? ultimoLote = ultimaRecepcion > DateTime.MinValue ? ultimaRecepcion.ToString(nsj.dltz(3100)) : null;
        string? emision = null;

        try
        {
            // With no row, the default tuple has a null Ruta, which the IsNullOrWhiteSpace check
            // catches.
            var archivo = await db.QueryFirstOrDefaultAsync<(int Anio, int Mes, string Ruta)>(nsj.dltz(20222));
            if (!string.IsNullOrWhiteSpace(archivo.Ruta) && File.Exists(archivo.Ruta))
            {
                using var fs = File.OpenRead(archivo.Ruta);
                foreach (var w in Despacho.LeerEmisionImss(fs, Despacho.RecortarTexto(archivo.Ruta, 3), 0).Ema)
                {
                    // Salaries are set only for NSS values already in porNss and above a
                    // threshold, rounded to 2 decimals.
                    if (porNss.TryGetValue(w.Key, out var s) && w.Value.Sdi > System.BitConverter.Int64BitsToDouble(nsh.dltr(3225)))
                        s.SalarioEmision = Math.Round((decimal)w.Value.Sdi, 2);
                }
                // The month is clamped and the day fixed at 1, so a bad stored month does not
                // throw while the label is built.
                emision = new DateTime(archivo.Anio, Math.Clamp(archivo.Mes, 1, (int)nsh.dltr(29)), 1)
                    .ToString(nsj.dltz(20223), new CultureInfo(nsj.dltz(3097)));
            }
        }
        catch
        {
        }

        return (porNss, ultimoLote, emision);
    }

    /// <summary>
    /// Dapper maps the accounting employee columns to SincContalink by name.
    /// </summary>
    public static async Task<List<SincContalink>> ContalinkAsync(SqlConnection db) =>
        (await db.QueryAsync<SincContalink>(nsj.dltz(20188))).ToList();

    /// <summary>
    /// Two scalar probes decide which of two payslip queries run; the included queries are joined
    /// into one statement. If neither probe returns 1, the result is empty with a null date. Keys
    /// ignore case, and only the date part is kept: (abc, day 10 14:00) and (ABC, day 3) give one
    /// entry, day 10 at midnight.
    /// </summary>
    public static async Task<(Dictionary<string, DateTime> PorCurp, DateTime? UltimaNomina)> PagosAsync(SqlConnection db)
    {
        var porCurp = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);
        DateTime? ultimaNomina = null;

        bool hayPrimera = await db.ExecuteScalarAsync<int>(nsj.dltz(20225)) == 1;
        bool haySegunda = await db.ExecuteScalarAsync<int>(nsj.dltz(20226)) == 1;

        var consultas = new List<string>();
        if (hayPrimera) consultas.Add(nsj.dltz(20227));
        if (haySegunda) consultas.Add(nsj.dltz(20228));
        if (consultas.Count == 0)
            return (porCurp, null);

        foreach (var (curp, fecha, _) in await db.QueryAsync<(string, DateTime?, string)>(string.Join(nsj.dltz(20229), consultas)))
        {
            // Rows without CURP or date are skipped and do not affect ultimaNomina.
            if (string.IsNullOrWhiteSpace(curp) || !fecha.HasValue) continue;
            var dia = fecha.Value.Date;
            if (!porCurp.TryGetValue(curp, out var previo) || dia > previo)
                porCurp[curp] = dia;
            if (!ultimaNomina.HasValue || dia > ultimaNomina.Value)
                ultimaNomina = dia;
        }

        return (porCurp, ultimaNomina);
    }

    /// <summary>
    /// A missing property or JSON null gives "". Strings are returned as-is, and other kinds as raw
    /// JSON text, so the number 123 becomes "123" and can still be parsed.
    /// </summary>
    private static string Cadena(JsonElement o, string p)
    {
        if (!o.TryGetProperty(p, out var v) || v.ValueKind == JsonValueKind.Null)
            return "";
        return v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : v.ToString();
    }

    /// <summary>
    /// Parses with the invariant culture; empty or unparseable text gives null.
    /// </summary>
    private static DateTime? FechaJson(JsonElement o, string p) =>
        DateTime.TryParse(Cadena(o, p), CultureInfo.InvariantCulture, DateTimeStyles.None, out var f) ? f : null;

    /// <summary>
    /// Parses decimals with a fixed NumberStyles mask and the invariant culture; failure gives
    /// null.
    /// </summary>
    private static decimal? DecimalJson(JsonElement o, string p) =>
        decimal.TryParse(Cadena(o, p), (NumberStyles)(int)nsh.dltr(5400), CultureInfo.InvariantCulture, out var v) ? v : null;

    /// <summary>
    /// Truncates to n characters so imported values stay within fixed lengths; shorter text is
    /// unchanged.
    /// </summary>
    private static string Recortar(string s, int n) => s.Length <= n ? s : s.Substring(0, n);

    /// <summary>
    /// Accepts the property either as an array or as an object wrapping the array under a fixed
    /// inner property. Missing properties and other kinds yield nothing, and non-object elements
    /// are skipped.
    /// </summary>
    private static IEnumerable<JsonElement> Arreglo(JsonElement raiz, string prop)
    {
        if (!raiz.TryGetProperty(prop, out var valor))
            yield break;
        if (valor.ValueKind == JsonValueKind.Object && valor.TryGetProperty(nsj.dltz(20224), out var interno))
            valor = interno;
        if (valor.ValueKind != JsonValueKind.Array)
            yield break;
        foreach (var o in valor.EnumerateArray())
        {
            if (o.ValueKind == JsonValueKind.Object)
                yield return o;
        }
    }

    public static async Task<(int Empleados, int Recibos, DateTime? UltimaNomina)> ImportarContalinkAsync(
        SqlConnection db, JsonElement raiz, string usuario, string origen)
    {
        // Employees with a missing, unparseable or non-positive Id are dropped, and duplicates
        // keep their first occurrence. Activo is true only when the field equals one fixed value,
        // ignoring case.
        var empleados = Arreglo(raiz, nsj.dltz(9622))
            .Select(o => new
            {
                Id = long.TryParse(Cadena(o, nsj.dltz(3893)), out var id) ? id : 0L,
                Num = Recortar(Cadena(o, nsj.dltz(20077)).Trim(), (int)nsh.dltr(46)),
                Nombre = Recortar(Cadena(o, nsj.dltz(9260)).Trim(), (int)nsh.dltr(5351)),
                Nss = Recortar(Cadena(o, nsj.dltz(20078)).Trim(), (int)nsh.dltr(46)),
                Curp = Recortar(Cadena(o, nsj.dltz(20079)).Trim().ToUpperInvariant(), (int)nsh.dltr(46)),
                Rfc = Recortar(Cadena(o, nsj.dltz(20080)).Trim(), (int)nsh.dltr(46)),
                Depto = Recortar(Cadena(o, nsj.dltz(20081)).Trim(), (int)nsh.dltr(2970)),
                Puesto = Recortar(Cadena(o, nsj.dltz(20082)).Trim(), (int)nsh.dltr(5038)),
                Activo = string.Equals(Cadena(o, nsj.dltz(2579)), nsj.dltz(2822), StringComparison.OrdinalIgnoreCase),
                Inicio = FechaJson(o, nsj.dltz(20083)),
                Fin = FechaJson(o, nsj.dltz(20084)),
                Sd = DecimalJson(o, nsj.dltz(20085)),
                Sbc = DecimalJson(o, nsj.dltz(19848)),
                Mod = FechaJson(o, nsj.dltz(20086)),
            })
            .Where(x => x.Id > 0L)
            .GroupBy(x => x.Id)
            .Select(g => g.First())
            .ToList();

        // Receipts need a UUID of at least a minimum length and are deduplicated by UUID, keeping
        // the first. Total falls back to a second property when the first is missing.
        var recibos = Arreglo(raiz, nsj.dltz(20211))
            .Select(o =>
            {
                var uuid = Recortar(Cadena(o, nsj.dltz(13624)).Trim().ToUpperInvariant(), (int)nsh.dltr(1345));
                var curp = Recortar(Cadena(o, nsj.dltz(19748)).Trim().ToUpperInvariant(), (int)nsh.dltr(46));
                var num = Recortar(Cadena(o, nsj.dltz(20087)).Trim(), (int)nsh.dltr(46));
                var nombre = Recortar(Cadena(o, nsj.dltz(20088)).Trim(), (int)nsh.dltr(5351));
                var fecha = FechaJson(o, nsj.dltz(20089));
                var dias = DecimalJson(o, nsj.dltz(20090));
                var total = DecimalJson(o, nsj.dltz(20091));
                return new
                {
                    Uuid = uuid,
                    Curp = curp,
                    Num = num,
                    Nombre = nombre,
                    Fecha = fecha,
                    Dias = dias,
                    Total = total ?? DecimalJson(o, nsj.dltz(12070)),
                    Estatus = Recortar(Cadena(o, nsj.dltz(12986)).Trim(), (int)nsh.dltr(1345)),
                    Tipo = Recortar(Cadena(o, nsj.dltz(20092)).Trim(), (int)nsh.dltr(18)),
                };
            })
            .Where(x => x.Uuid.Length >= (int)nsh.dltr(365))
            .GroupBy(x => x.Uuid)
            .Select(g => g.First())
            .ToList();

        // Both checks run before any write, so an empty or oversized payload changes nothing.
        if (empleados.Count == 0 && recibos.Count == 0)
            throw new ArgumentException(nsj.dltz(20212));
        if (empleados.Count > (int)nsh.dltr(2538) || recibos.Count > (int)nsh.dltr(5595))
            throw new ArgumentException(nsj.dltz(20213));

        // Every command below passes tx. If one throws, the transaction is disposed without Commit
        // and its writes are rolled back.
        using var tx = db.BeginTransaction();

        if (empleados.Count > 0)
        {
            // The first statement runs once; the second gets the list, and Dapper runs it once per
            // employee.
            await db.ExecuteAsync(nsj.dltz(20214), null, tx);
            await db.ExecuteAsync(nsj.dltz(20215), empleados, tx);
        }

        if (recibos.Count > 0)
        {
            // Receipts go in fixed-size chunks. For each chunk, the first command receives its
            // UUID array, and the second runs once per receipt.
            foreach (var lote in recibos.Chunk((int)nsh.dltr(5341)))
            {
                await db.ExecuteAsync(nsj.dltz(20216), new { u = lote.Select(x => x.Uuid).ToArray() }, tx);
                await db.ExecuteAsync(nsj.dltz(20217), lote, tx);
            }
        }

        // Read inside the transaction, so it sees the rows just written.
        var ultimaNomina = await db.ExecuteScalarAsync<DateTime?>(nsj.dltz(20218), null, tx);

        // Logs the user and origin, truncated to fixed lengths, with the counts after
        // deduplication and the latest payroll date.
        await db.ExecuteAsync(nsj.dltz(20219), new
        {
            u = Recortar(usuario, (int)nsh.dltr(5038)),
            o = Recortar(origen, (int)nsh.dltr(1345)),
            e = empleados.Count,
            r = recibos.Count,
            n = ultimaNomina,
        }, tx);

        tx.Commit();
        return (empleados.Count, recibos.Count, ultimaNomina);
    }

    public static async Task<(List<SincFila> Filas, object Leyenda)> CalcularAsync(SqlConnection db)
    {
        // Sources load one after another on the same connection before any evaluation.
        var exp = await ExpedientesAsync(db);
        var (imss, ultimoLoteIdse, emision) = await ImssAsync(db);
        var contalink = await ContalinkAsync(db);
        var (pagos, ultimaNomina) = await PagosAsync(db);
        // With no import row, the default tuple has a null Fecha, and the legend's contalink entry
        // becomes null.
        var importacion = await db.QueryFirstOrDefaultAsync<(DateTime? Fecha, string Usuario, int Empleados, int Recibos)>(nsj.dltz(20187));

        // Evaluar receives DateTime.Today as hoy.
        var filas = Evaluar(exp, imss, contalink, pagos, ultimaNomina, DateTime.Today);

        return (filas, new
        {
            ultimoLoteIdse,
            emision,
            contalink = importacion.Fecha.HasValue
                ? new
                {
                    fecha = importacion.Fecha.Value.ToString(nsj.dltz(3100)),
                    usuario = importacion.Usuario,
                    empleados = importacion.Empleados,
                    recibos = importacion.Recibos,
                }
                : null,
            ultimaNomina = ultimaNomina?.ToString(nsj.dltz(3080)),
        });
    }

    /// <summary>
    /// Maps the three known priority values to 0, 1 and 2, and anything else to 3; it is the sort
    /// key for rows.
    /// </summary>
    internal static int Prioridad(string p) =>
        p == nsj.dltz(6644) ? 0
        : p == nsj.dltz(6645) ? 1
        : p == nsj.dltz(6646) ? 2
        : 3;
}
