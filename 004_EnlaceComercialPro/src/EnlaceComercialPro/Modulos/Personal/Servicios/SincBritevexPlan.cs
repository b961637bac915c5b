/*
 * Compares the last stored snapshot of payroll rows (foto, keyed by code) with the current payroll
 * rows and the stored staff records, and builds a PlanSinc of actions without changing anything.
 * Planear first indexes payroll rows by code and records by code, CURP and NSS, then runs a size
 * guard that can return a plan with only Pausar set. Otherwise it walks each current payroll row
 * to choose a link, creation, decision, termination, rehire or field changes, and finally flags
 * snapshot codes that no longer appear in payroll. Codes under review (codigosPendientes) and
 * already-closed decisions (clavesCerradas) suppress actions, and held codes are listed in
 * Retenidos.
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using TipoAccionSinc = SynoBex.Modulos.Personal.Modelos.TipoAccionSinc;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Diff puro entre el snapshot y el expediente — sin SQL ni red. Devuelve acciones, no efectos
/// secundarios; el Aplicar uno por uno.
/// </summary>
public static class SincBritevexPlan
{
    /// <summary>
    /// Invariant culture makes FDec always write a dot separator, e.g. 350.5 becomes "350.50", so
    /// salary strings compare the same whatever the server locale is.
    /// </summary>
    private static readonly CultureInfo CM = CultureInfo.InvariantCulture;

    /// <summary>Campo de la foto → etiqueta.</summary>
    public static readonly IReadOnlyDictionary<string, string> Campos =
        new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            ["Nombre"] = "Nombre",
            ["Curp"] = "CURP",
            ["Rfc"] = "RFC",
            ["Nss"] = "NSS",
            ["Puesto"] = "Puesto",
            ["Departamento"] = "Departamento",
            ["Sd"] = "Salario diario",
            ["Sdi"] = "Salario integrado",
            ["Periodicidad"] = "Periodicidad de pago",
            ["FechaIngreso"] = "Fecha de ingreso",
        };

    /// <summary>
    /// foto holds each code's state as of the previous sync, codigosPendientes are codes open
    /// elsewhere for review, clavesCerradas are decision keys already resolved, and hoy is the
    /// fallback date when payroll gives none.
    /// </summary>
    public static PlanSinc Planear(
        IReadOnlyDictionary<string, FotoEmpleadoCpq> foto,
        IEnumerable<EmpleadoNominaCpq> britevex,
        IEnumerable<ExpedienteSinc> expedientes,
        ConfigSincBritevex cfg,
        ISet<string> codigosPendientes,
        ISet<string> clavesCerradas,
        DateTime hoy)
    {
        // Payroll rows are keyed by DigitosFinales of their code, which keeps at most the last
        // eight characters of the Digitos output; rows where it yields null (empty or all zeros)
        // are dropped entirely.
        var plan = new PlanSinc();

        // Colisiones: si dos filas de la nómina comparten código, cuenta la primera; si dos expedientes
        // comparten CURP/NSS, ninguno se liga por ese dato.
        var cur = britevex
            .Where(e => DigitosFinales(e.Codigo) is not null)
            .GroupBy(e => DigitosFinales(e.Codigo)!, StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);

        // Materialized once because the records are enumerated three times to build the indexes.
        var lista = expedientes.ToList();
        // Keyed by the trimmed code as stored, not by DigitosFinales, so a record is found by a
        // payroll key only when its stored code already has that same form.
        var porCodigo = lista
            .Where(x => !string.IsNullOrWhiteSpace(x.Codigo))
            .GroupBy(x => x.Codigo.Trim(), StringComparer.OrdinalIgnoreCase)
            .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
        // Any CURP shared by two or more records is dropped from this index, so neither record can
        // be found by it.
        var porCurp = lista
            .Where(x => DigitosFinales(x.Curp, 5666) is not null)
            .GroupBy(x => DigitosFinales(x.Curp, 5666)!, StringComparer.Ordinal)
            .Where(g => g.Count() == 1)
            .ToDictionary(g => g.Key, g => g.First());
        // Same rule as the CURP index: a duplicated NSS matches nothing.
        var porNss = lista
            .Where(x => DigitosFinales(x.Nss, 5668) is not null)
            .GroupBy(x => DigitosFinales(x.Nss, 5668)!, StringComparer.Ordinal)
            .Where(g => g.Count() == 1)
            .ToDictionary(g => g.Key, g => g.First());

        // Tope de seguridad: si casi todo el universo desapareció a la vez, el DBNAME apunta a otro lado
        // o el motor de la nómina se cayó. Aplicar eso sería una operación, no una sincronización.
        int desaparecidos = foto.Keys.Count(k => cur.ContainsKey(k) == false && porCodigo.TryGetValue(k, out var x) && x.Activo && !codigosPendientes.Contains(k));
        // Counts current rows whose snapshot shows a different person according to OtraPersona;
        // codes under review are left out of this count and the previous one.
        int reusados = cur.Count(kv => foto.TryGetValue(kv.Key, out var f) && !codigosPendientes.Contains(kv.Key) && OtraPersona(f, SincBritevexAplicar.Normalizar(kv.Value)));
        // The limit grows with the snapshot but never falls below 5: a 360-code snapshot allows 20
        // combined changes, so 21 pauses; a 50-code snapshot gives 50/18 = 2, raised to 5.
        int maxCambios = Math.Max(5, foto.Count / 18);
        if (desaparecidos + reusados > maxCambios)
        {
            // Returning here leaves Acciones and Retenidos empty, so nothing is applied until the
            // cause is checked.
            plan.Pausar = $"El cambio es muy grande ({desaparecidos} ya no están y {reusados} son otra persona) — no se aplica nada en automático. Verifica la ruta de la nómina antes de continuar.";
            return plan;
        }

        foreach (var (codigo, cpq) in cur)
        {
            // A held code gets no action of any kind in this run.
            if (codigosPendientes.Contains(codigo))
            {
                // El Importador está abierto sobre este código: pisarle el expediente aquí desharía lo que la
                // persona está revisando y, peor, abriría una segunda alta con el mismo código.
                plan.Retenidos.Add(codigo);
                continue;
            }

            // s is the normalized payroll row, and all comparisons below use it; cpq is passed on
            // unchanged as Empleado.
            var s = SincBritevexAplicar.Normalizar(cpq);
            // antes is null when the code did not exist at the previous sync.
            foto.TryGetValue(codigo, out var antes);
            porCodigo.TryGetValue(codigo, out var exp);
            bool activoAhora = string.Equals(s.Estado, "Activo", StringComparison.OrdinalIgnoreCase);

            if (exp is null)
            {
                // Sin expediente con ese código: antes de crear se busca la misma persona por CURP y luego
                // por NSS, para no dejar dos expedientes activos para una sola baja.
                bool reingresoSinExpediente = antes is not null && activoAhora
                    && !string.Equals(antes.Estado, "Activo", StringComparison.OrdinalIgnoreCase);
                // A match is searched for only when the code is new to the snapshot or is a
                // rehire; a code that was already active in the snapshot but has no record gets no
                // action here.
                if (antes is null || reingresoSinExpediente)
                {
                    // CURP is tried first, and NSS only when there is no CURP match.
                    var hallado = (s.Curp is not null && porCurp.TryGetValue(s.Curp, out var c) ? c : null)
                                  ?? (s.Nss is not null && porNss.TryGetValue(s.Nss, out var n) ? n : null);

                    // A link is made only when the matched record has no code yet. The record is
                    // reactivated, dated with the payroll hire date, only if payroll shows it
                    // active, the record is inactive and CrearAltas allows it.
                    if (hallado is not null && string.IsNullOrWhiteSpace(hallado.Codigo))
                    {
                        bool reactivar = activoAhora && !hallado.Activo && cfg.CrearAltas;
                        plan.Acciones.Add(new AccionSinc
                        {
                            Tipo = TipoAccionSinc.Ligar,
                            Codigo = codigo,
                            ExpedienteId = hallado.Id,
                            Nombre = s.Nombre ?? "",
                            Empleado = cpq,
                            Reactivar = reactivar,
                            Fecha = reactivar ? ExpedienteDesdeBritevex.Ingreso(cpq) : null,
                            Detalle = $"El trabajador {codigo} ya tiene código estándar en la nómina" + (reactivar ? " — reactivado en SOLROTIX por la más reciente de SAE" : "") + ".",
                        });
                    }
                    else if (hallado is not null)
                    {
                        // En otra nómina: no se toca, pero se dice — el administrador a veces sí quiere moverlo.
                        var clave = $"otra:{codigo}:{hallado.Id}";
                        // The key is built from the code and the record id, so once an
                        // administrator closes this decision it stays closed in later runs; the
                        // code is held only while the decision is open.
                        if (!clavesCerradas.Contains(clave))
                        {
                            plan.Acciones.Add(new AccionSinc
                            {
                                Tipo = TipoAccionSinc.Decision,
                                Campo = "otra_nomina",
                                Codigo = codigo,
                                ExpedienteId = hallado.Id,
                                Nombre = s.Nombre ?? "",
                                Empleado = cpq,
                                Clave = clave,
                                Detalle = $"El trabajador {codigo} parece ser {hallado.Nombre} ({hallado.Codigo}" + (hallado.Activo ? "" : ", que en SOLROTIX está dado de baja") + ")",
                            });
                            plan.Retenidos.Add(codigo);
                        }
                    }
                    else if (activoAhora && cfg.CrearAltas)
                    {
                        // Reached only when neither CURP nor NSS matched, the payroll row is
                        // active and creation is enabled; an inactive new row gets nothing.
                        plan.Acciones.Add(new AccionSinc
                        {
                            Tipo = TipoAccionSinc.Crear,
                            Codigo = codigo,
                            Nombre = s.Nombre ?? "",
                            Empleado = cpq,
                            Detalle = (reingresoSinExpediente
                                          ? "Sin código en su ficha y ya dado de baja; en SAE aparece otra vez"
                                          : "No está en SOLROTIX")
                                      + " — se crea el expediente, con nómina y fecha de ingreso tomadas de SAE"
                                      + (ExpedienteDesdeBritevex.Ingreso(cpq) is { } fi ? $" ({fi:yyyy-MM-dd})" : "") + ".",
                        });
                    }
                }
                // Everything below needs an existing record.
                continue;
            }

            // A record exists but the snapshot has no baseline for this code, so no difference can
            // be measured in this run.
            if (antes is null)
                continue;

            if (OtraPersona(antes, s))
            {
                // Código reutilizado por SAE: ni SOLROTIX ni antes se reescriben.
                var clave = $"reuso:{codigo}:{s.Curp ?? s.Nss ?? s.Nombre}";
                // When this decision was already closed, processing falls through to the
                // termination, rehire and field checks for the new person.
                if (!clavesCerradas.Contains(clave))
                {
                    plan.Acciones.Add(new AccionSinc
                    {
                        Tipo = TipoAccionSinc.Decision,
                        Campo = "reuso_codigo",
                        Codigo = codigo,
                        ExpedienteId = exp.Id,
                        Nombre = exp.Nombre ?? "",
                        Empleado = cpq,
                        Clave = clave,
                        Detalle = $"El trabajador {codigo} era {antes.Nombre} ({antes.Curp ?? "CURP desconocida"}); ahora en la nómina es {s.Nombre} ({s.Curp ?? "CURP desconocida"}). No se toca nada.",
                    });
                    plan.Retenidos.Add(codigo);
                    continue;
                }
            }

            // Baja o reingreso de la persona.
            bool activoAntes = string.Equals(antes.Estado, "Activo", StringComparison.OrdinalIgnoreCase);
            bool reingreso = false;
            // A termination needs the snapshot active, payroll now inactive and the record still
            // active; the date is the payroll termination date or hoy, reduced to the day.
            if (activoAntes && !activoAhora && exp.Activo && cfg.PasarBajas)
            {
                plan.Acciones.Add(new AccionSinc
                {
                    Tipo = TipoAccionSinc.Baja,
                    Codigo = codigo,
                    ExpedienteId = exp.Id,
                    Nombre = exp.Nombre ?? "",
                    Fecha = (s.FechaBaja ?? hoy).Date,
                    Detalle = $"Fecha de baja tomada de SAE ({(s.FechaBaja ?? hoy):yyyy-MM-dd}).",
                });
            }
            else if (!activoAntes && activoAhora && !exp.Activo && cfg.CrearAltas)
            {
                // Marks the rehire so the hire-date comparison below is skipped, because the
                // Reingreso action already carries that date.
                reingreso = true;
                // Without a payroll hire date, the rehire is dated hoy.
                var fi = ExpedienteDesdeBritevex.Ingreso(cpq) ?? hoy.Date;
                plan.Acciones.Add(new AccionSinc
                {
                    Tipo = TipoAccionSinc.Reingreso,
                    Codigo = codigo,
                    ExpedienteId = exp.Id,
                    Nombre = exp.Nombre ?? "",
                    Fecha = fi,
                    Detalle = $"Reingreso ({fi:yyyy-MM-dd}), tomado de SAE.",
                });
            }

            // Datos propios de la nómina: SOLROTIX acompaña a SAE.
            if (cfg.ActualizarDatos)
            {
                // Diferencia is called with the snapshot, payroll and record values as comparable
                // strings. CURP, RFC, NSS and Departamento pass through DigitosFinales on the
                // record side, with the second argument capping how many trailing characters are
                // kept.
                Diferencia("Nombre", antes.Nombre, s.Nombre, exp.Nombre, s.Nombre);
                Diferencia("Curp", antes.Curp, s.Curp, DigitosFinales(exp.Curp, 5666), s.Curp);
                Diferencia("Rfc", antes.Rfc, s.Rfc, DigitosFinales(exp.Rfc, 5667), s.Rfc);
                Diferencia("Nss", antes.Nss, s.Nss, DigitosFinales(exp.Nss, 5668), s.Nss);
                Diferencia("Puesto", antes.Puesto, s.Puesto, exp.Puesto, s.Puesto);
                Diferencia("Departamento", antes.Departamento, s.Departamento, DigitosFinales(exp.Departamento, 5534), s.Departamento);
                // FDec turns zero into null, so a zero salary in payroll never produces a change.
                Diferencia("Sd", FDec(antes.Sd), FDec(s.Sd), FDec(exp.SalarioDiario), s.Sd);
                Diferencia("Sdi", FDec(antes.Sdi), FDec(s.Sdi), FDec(exp.Sdi), s.Sdi);
                Diferencia("Periodicidad", antes.Periodicidad, s.Periodicidad, exp.Periodicidad, s.Periodicidad);

                if (!reingreso)
                {
                    // Both dates are resolved through IngresoFoto, so a later rehire date counts
                    // as the hire date.
                    var fAntes = IngresoFoto(antes);
                    var fAhora = IngresoFoto(s);
                    Diferencia("FechaIngreso", F(fAntes), F(fAhora), F(exp.FechaIngreso), fAhora);
                }
            }

            // A change is proposed only if payroll moved since the snapshot, the new value exists
            // and the record does not already hold it. Example: snapshot "A", payroll "B", record
            // "A" gives a change from A to B; with the record already "B" nothing is proposed;
            // with snapshot and payroll both "A" and the record "C", the local value is kept.
            // Valor carries the typed value to apply.
            void Diferencia(string campo, string? vPrev, string? vNuevo, string? vExp, object? valor)
            {
                // SAE manda cuando el dato cambió allá y el expediente no lo tiene todavía.
                if (eq(vPrev, vNuevo) || vNuevo is null || eq(vExp, vNuevo)) return;
                plan.Acciones.Add(new AccionSinc
                {
                    Tipo = TipoAccionSinc.Cambio,
                    Codigo = codigo,
                    ExpedienteId = exp.Id,
                    Nombre = exp.Nombre ?? "",
                    Campo = campo,
                    Antes = vExp ?? "(vacío)",
                    Despues = vNuevo,
                    Valor = valor,
                    Detalle = $"{Campos[campo]}: {vExp ?? "(vacío)"} → {vNuevo}",
                });
            }
        }

        // Activos que ya no están en la nómina.
        foreach (var k in foto.Keys.Where(k => !cur.ContainsKey(k)))
        {
            // Held codes are listed but get no decision.
            if (codigosPendientes.Contains(k)) { plan.Retenidos.Add(k); continue; }
            // Only active records raise a decision; an inactive record whose code vanished is left
            // as it is.
            if (porCodigo.TryGetValue(k, out var exp) && exp.Activo)
            {
                // One key per code, so closing the decision silences it for that code in later
                // runs.
                var clave = $"alta-extraviada:{k}";
                if (clavesCerradas.Contains(clave)) continue;
                plan.Acciones.Add(new AccionSinc
                {
                    Tipo = TipoAccionSinc.Decision,
                    Campo = "alta_extraviada",
                    Codigo = k,
                    ExpedienteId = exp.Id,
                    Nombre = exp.Nombre ?? "",
                    Clave = clave,
                    Detalle = $"El trabajador {k} ({exp.Nombre}) no existe en SAE y en la nómina actual no aparece como permanente; se desliga de ese número, queda baja y se busca si en otra nómina o en la copia importada sí está",
                });
                plan.Retenidos.Add(k);
            }
        }

        return plan;
    }

    /// <summary>
    /// Takes the string returned by ExpedienteDesdeBritevex.Dig, keeps its last soloDigitos
    /// characters and returns null when nothing is left or everything is zero. Example with the
    /// default 8: "1234567890" becomes "34567890", and "0000" becomes null.
    /// </summary>
    private static string? DigitosFinales(string? v, int soloDigitos = 8)
    {
        string t = ExpedienteDesdeBritevex.Dig(v);
        if (t.Length > soloDigitos) t = t[^soloDigitos..];
        return t.Length == 0 || t.All(c => c == '0') ? null : t;
    }

    /// <summary>
    /// Returns true only when the identity evidence really disagrees. Different CURPs with the same
    /// NSS and name count as the same person; different CURPs and different names count as another
    /// person; when either side lacks a CURP, both NSS and name must differ.
    /// </summary>
    public static bool OtraPersona(FotoEmpleadoCpq antes, FotoEmpleadoCpq ahora)
    {
        bool curp = antes.Curp is not null && ahora.Curp is not null && !string.Equals(antes.Curp, ahora.Curp, StringComparison.Ordinal);
        bool nss = antes.Nss is not null && ahora.Nss is not null && !string.Equals(antes.Nss, ahora.Nss, StringComparison.Ordinal);
        // Names are compared by letters only, in upper case, so spaces and punctuation are
        // ignored; accented and unaccented letters still count as different.
        bool nombre = Letras(antes.Nombre).Length > 0 && Letras(ahora.Nombre).Length > 0 && !string.Equals(Letras(antes.Nombre), Letras(ahora.Nombre), StringComparison.Ordinal);

        // Una CURP distinta sola no basta: debe diferir también el NSS o el nombre. Sin CURP en alguno de los
        // dos lados, deben diferir ambos.
        if (curp)
            return nss || nombre;
        return (antes.Curp is null || ahora.Curp is null) && nss && nombre;
    }

    // Ingreso vigente: el reingreso cuenta cuando es posterior al alta.
    public static DateTime? IngresoFoto(FotoEmpleadoCpq f)
    {
        // A rehire date counts only when it is strictly after the hire date; an equal, earlier or
        // missing rehire date falls back to FechaAlta.
        DateTime? ing = f.FechaReingreso is { } r && f.FechaAlta is { } a && r > a ? r : f.FechaAlta;
        return ing?.Date;
    }

    private static string Letras(string? s) =>
        new string(((s ?? "").Where(char.IsLetter)).ToArray()).ToUpperInvariant();

    /// <summary>
    /// Null and empty are equal, and surrounding spaces and letter case are ignored.
    /// </summary>
    private static bool eq(string? a, string? b) => (a ?? "").Trim().Equals((b ?? "").Trim(), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Returns null for null or zero, otherwise two decimals with a dot.
    /// </summary>
    private static string? FDec(decimal? v) => v is { } d && d != 0 ? d.ToString("0.00", CM) : null;
    /// <summary>
    /// Formats the day only, so times are ignored; null passes through unchanged.
    /// </summary>
    private static string? F(DateTime? d) => d?.ToString("yyyy-MM-dd");
}
