/*
 * Builds one row per worker and bimester from contracts, their workers and optional EBA and SUA
 * data, then writes the three comma-separated files. Calcular goes through every contract and
 * worker and limits each worker's dates to the two bimesters of the requested four-month period
 * and to the current date. Each row is filled from EBA when that bimester has a record for the
 * worker, otherwise day by day from SUA. It then totals the rows by credit status and puts missing
 * subject or contract data in Faltan and lesser problems in Avisos. Archivos must receive that
 * Resultado with the same Sujeto and contract list, and formats every field through T, T2, Tel,
 * CP, Num and Fecha.
 */
using System.Text;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Motor de calculo y exportacion del layout SISUB para el informe patronal INFONAVIT.
///
/// El calculo (Calcular) arma aportaciones, amortizaciones y dias por trabajador y bimestre a partir de los datos
/// cargados en el sistema: EBA(txt) y, si falta, SUA(xlsx). La exportacion (Archivos) genera los archivos del patron,
/// de los contratos y de los trabajadores.
/// </summary>
public static class SisubCalculo
{
    /// <summary>
    /// Three fixed header lines for the subject file; Archivos appends exactly one data row after
    /// them, and its column order must match the third line.
    /// </summary>
    private const string EncabezadoPatronal =
        "a-Datos Generales,,,,,,,,,,,,,,,,,,,,,,,c-Los Montos de las Aportaciones y Amortizaciones,,,f-Copia simple del registro emitido por la Secretaría del Trabajo y Previsión Social.\r\n" +
        "Periodo,,b-Datos de identificación,,,,,c-Domicilio fiscal,,,,,,,,,d-Datos actuales de la escritura pública,,,,,,,g-Aportación y Amortización,,,a-Registro en STPS\r\n" +
        "cuatrimestre que declara,año que se declara,Registro Federal de Contribuyente,Nombre denominacion o razon social,Correo electronico,Telefono (numero extension),Registro patronal,Calle,Numero exterior,Numero interior,Entre calle,Y calle,Colonia,Codigo Postal,Municipio o Alcaldia,Entidad Federativa,Representante legal,Administrador Unico,Numero de escritura,Nombre del Notario Publico,Numero de Notario Publico,Fecha de escritura publica ,Folio mercantil ,Aportacion sin credito de los trabajadores del contrato,Aportacion con credito de los trabajadores del contrato,Amortizacion de los trabajadores del contrato,Numero de registro ante la Secretaria de Trabajo y Prevision Social\r\n";

    /// <summary>
    /// Three fixed header lines for the contracts file; Archivos appends one data row per contract
    /// in the order of the third line.
    /// </summary>
    private const string EncabezadoContratos =
        "b-Contratos de servicio,,,,,,,,,,,,,,,,,,,,,,,,\r\n" +
        "Periodo,,a-Datos generales del contrato,,,,,,,,,b-Identificación del beneficiario de los servicios o trabajos contratados,,,c-Domicilio fiscal del beneficiario de los servicios o trabajos contratados,,,,,,,,,,\r\n" +
        "cuatrimestre que declara,año que se declara,Registro Federal de Contribuyente del sujeto obligado,Numero de contrato,Tipo de contrato,Objeto del contrato,Monto del contrato,Vigencia (del contrato),Fecha de inicio (del contrato), Fecha de termino (del contrato),Numero estimado mensual de trabajadores que se pondran a disposicion (del contrato),Registro Federal de Contribuyentes,Nombre denominacion o razon social,Registro Patronal ante el IMSS,Calle,Numero exterior,Numero interior,Entre calle,Y calle,Colonia,Codigo Postal,Municipio o Alcaldia,Entidad Federativa,Correo electronico,telefono (numero extension)\r\n";

    /// <summary>
    /// Invariant culture makes decimals use a dot and keeps date text the same whatever the server
    /// locale is, which matters because a comma decimal would split a field.
    /// </summary>
    private static readonly System.Globalization.CultureInfo _cultura = System.Globalization.CultureInfo.InvariantCulture;

    /// <summary>
    /// Rounds to two places with the default to-even rule and always prints two decimals, e.g.
    /// 1234.5 becomes "1234.50" and 2.345 becomes "2.34".
    /// </summary>
    public static string Num(decimal v) =>
        System.Math.Round(v, 2).ToString("0.00", _cultura);

    /// <summary>Texto seguro para SISUB: sin acentos, mayusculas, solo A-Z, 0-9, espacio y & . / -</summary>
    public static string T(string s, int max = 300)
    {
        // Null or empty input becomes the literal N/A that the layout uses for absent values.
        if (string.IsNullOrEmpty(s)) return "N/A";

        // FormD splits accented letters into base letter plus combining mark so the loop below can
        // drop the marks, e.g. "Peña Núñez, S.A." ends as "PENA NUNEZ S.A." after the comma is
        // turned into a space.
        string normalizado = s.Trim().ToUpperInvariant().Normalize(System.Text.NormalizationForm.FormD);
        var sb = new StringBuilder(normalizado.Length);
        foreach (char c in normalizado)
        {
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) !=
                System.Globalization.UnicodeCategory.NonSpacingMark) sb.Append(c);
        }
        string h = sb.ToString().Normalize(System.Text.NormalizationForm.FormC);

        h = h.Replace('\u00D1', 'N');
        // Any character outside the allowed set becomes a space, and the next line collapses runs
        // of spaces, so "A,,B" ends as "A B".
        h = System.Text.RegularExpressions.Regex.Replace(h, @"[^A-Z0-9 &./-]", " ");
        h = System.Text.RegularExpressions.Regex.Replace(h, @"\s+", " ").Trim();
        // Input made only of disallowed characters also falls back to N/A; otherwise the text is
        // cut to max and trimmed again so a cut never leaves a trailing space.
        if (h.Length == 0) return "N/A";
        return h.Length > max ? h.Substring(0, max).Trim() : h;
    }

    private static string T2(string s)
    {
        // Keeps only ASCII letters and digits with no case change or length limit, e.g. "AB-12 3"
        // becomes "AB123"; empty results become N/A.
        string v = System.Text.RegularExpressions.Regex.Replace(s ?? "", @"[^0-9A-Za-z]", "");
        return string.IsNullOrEmpty(v) ? "N/A" : v;
    }

    private static string Tel(string s)
    {
        string v = System.Text.RegularExpressions.Regex.Replace(s ?? "", @"[^0-9]", "");
        // Takes the last ten digits when there are more, e.g. "55 1234 5678 9" has eleven digits
        // and yields "5123456789"; shorter digit strings are returned unchanged.
        return v.Length < 10 ? (string.IsNullOrEmpty(v) ? "N/A" : v) : v.Substring(v.Length - 10);
    }

    private static string CP(string s)
    {
        string v = System.Text.RegularExpressions.Regex.Replace(s ?? "", @"[^0-9]", "");
        // Only an exactly five-digit result is accepted; Calcular also uses the N/A result to
        // detect a missing postal code.
        return v.Length == 5 ? v : "N/A";
    }

    /// <summary>
    /// Day, month, year with no separators, e.g. 3 March 2024 becomes "03032024".
    /// </summary>
    private static string Fecha(System.DateTime? d) => d.HasValue ? d.Value.ToString("ddMMyyyy", _cultura) : "N/A";

    /// <summary>Solo digitos, sin truncar ni rellenar.</summary>
    public static string SoloDigitos(string s) => System.Text.RegularExpressions.Regex.Replace(s ?? "", @"[^0-9]", "");

    /// <summary>
    /// Four-month period c covers bimesters 2c-1 and 2c, e.g. period 2 gives bimesters 3 and 4; c
    /// is expected in 1..3 so bimesters stay in 1..6.
    /// </summary>
    public static int[] BimestresDe(int c) => new[] { 2 * c - 1, 2 * c };

    public static (System.DateTime ini, System.DateTime fin) RangoBimestre(int anio, int b)
    {
        // Bimester b starts on month 2b-1 and ends the day before two months later, e.g. year
        // 2024, bimester 3 runs from 1 May to 30 June.
        var ini = new System.DateTime(anio, 2 * b - 1, 1);
        return (ini, ini.AddMonths(2).AddDays(-1));
    }

    /// <summary>Un contrato con sus trabajadores.</summary>
    public sealed class Contrato
    {
        /// <summary>
        /// Key used to link rows to contracts; Archivos builds a dictionary from it, so ids must be
        /// unique or ToDictionary throws.
        /// </summary>
        public int Id;
        public string Numero = "";
        public System.DateTime Inicio;
        public System.DateTime? Fin;
        public decimal? Monto;
        public string Cliente = "";
        public string ClienteRfc = "";
        public string ClienteRegistroPatronal = "";
        public string Objeto = "";
        public string Correo = "";
        public string Telefono = "";
        public string Calle = "";
        public string NumExterior = "";
        public string NumInterior = "";
        public string Colonia = "";
        public string CodigoPostal = "";
        public string Municipio = "";
        public string Entidad = "";
        public string FuenteTrabajadores = "";
        public List<Trabajador> Trabajadores = new();
    }

    public sealed class Trabajador
    {
        public string Nss = "";
        public string Nombre = "";
        /// <summary>
        /// Worker start date; Calcular uses it only when it is later than the contract start.
        /// </summary>
        public System.DateTime? Desde;
    }

    /// <summary>Datos del patron que presenta el informe.</summary>
    public sealed class Sujeto
    {
        public string Rfc = "";
        public string Nombre = "";
        public string Correo = "";
        public string Telefono = "";
        public string RegistroPatronal = "";
        public string Calle = "";
        public string NumExterior = "";
        public string NumInterior = "";
        public string EntreCalle = "";
        public string YCalle = "";
        public string Colonia = "";
        public string CodigoPostal = "";
        public string Municipio = "";
        public string Entidad = "";
        public string RepresentanteLegal = "";
        public string AdministradorUnico = "";
        public string NumeroEscritura = "";
        public string NotarioNombre = "";
        public string NotarioNumero = "";
        public string FolioMercantil = "";
        public System.DateTime? FechaEscritura;
        public string RegistroStps = "";
        public string TipoContrato = "";
    }

    /// <summary>Aportacion, amortizacion y dias de un trabajador en un bimestre.</summary>
    public sealed class Fila
    {
        public int Bimestre;
        public string Nss = "";
        public string Nombre = "";
        /// <summary>
        /// Parallel lists of contract ids and contract numbers, appended together so the same index
        /// refers to the same contract.
        /// </summary>
        public List<int> Contratos = new();
        public List<string> ContratosNum = new();
        public int Dias;
        public int DiasIncapacidad;
        public decimal PercepcionesFijas;
        public decimal SalarioNoExcedente;
        public decimal Aportacion;
        public decimal Amortizacion;
        /// <summary>
        /// Decides whether the row's Aportacion counts toward AportacionConCredito or
        /// AportacionSinCredito.
        /// </summary>
        public bool ConCredito;
        /// <summary>
        /// Holds "EBA", "SUA" or "Sin datos" according to which branch of Calcular filled the row.
        /// </summary>
        public string Fuente = "";
        public List<string> Avisos = new();
    }

    public sealed class Resultado
    {
        public int Anio;
        public int Cuatrimestre;
        public int[] Bimestres = Array.Empty<int>();
        public List<Fila> Filas = new();
        public decimal AportacionSinCredito;
        public decimal AportacionConCredito;
        public decimal Amortizacion;
        /// <summary>
        /// Faltan lists required subject or contract data that is missing; Avisos holds warnings
        /// that do not block the files.
        /// </summary>
        public List<string> Faltan = new();
        public List<string> Avisos = new();
        public List<string> BimestresConEmision = new();
        public List<string> BimestresSinEmision = new();
    }

    /// <summary>
    /// hoy limits every interval so days after the current date are never counted; ebaPorBimestre
    /// maps a bimester to workers keyed by the first ten NSS digits.
    /// </summary>
    public static Resultado Calcular(int anio, int cuat, Sujeto suj, List<Contrato> contratos, SuaDatos? sua,
        Dictionary<int, Dictionary<string, TrabajadorEba>> ebaPorBimestre, System.DateTime hoy)
    {
        var r = new Resultado { Anio = anio, Cuatrimestre = cuat, Bimestres = BimestresDe(cuat) };
        // Without SUA, or with a zero UMA, the daily cap is decimal.MaxValue, so salaries are not
        // capped at all.
        decimal uma = sua?.Uma ?? 0;
        decimal umbralInc = uma > 0 ? uma * 25m : decimal.MaxValue;

        // A bimester counts as issued when ebaPorBimestre has an entry for it, even an empty one.
        foreach (int b in r.Bimestres)
            (ebaPorBimestre.ContainsKey(b) ? r.BimestresConEmision : r.BimestresSinEmision).Add(b.ToString());

        var filas = new Dictionary<string, Fila>();

        foreach (var k in contratos)
        {
            // Open-ended contracts run to the last day of month 4·cuat, e.g. cuat 2 gives 31
            // August, the end of bimester 4.
            System.DateTime fin = k.Fin ?? new System.DateTime(anio, 4 * cuat, 1).AddMonths(1).AddDays(-1);
            foreach (var t in k.Trabajadores)
            {
                string nss = SoloDigitos(t.Nss);
                if (nss.Length != 11) { r.Avisos.Add($"{t.Nombre} NSS {t.Nss} con mal formato"); continue; }
                // The worker's effective start is the later of their own start and the contract
                // start.
                System.DateTime inicio = t.Desde.HasValue && t.Desde.Value > k.Inicio ? t.Desde.Value.Date : k.Inicio.Date;

                foreach (int bim in r.Bimestres)
                {
                    var (bIni, bFin) = RangoBimestre(anio, bim);
                    // The interval is the overlap of the worker's dates with the bimester, then
                    // cut at today; if nothing remains, the bimester is skipped for this worker.
                    var ini = inicio > bIni ? inicio : bIni;
                    var fini = fin < bFin ? fin.Date : bFin;
                    if (fini > hoy) fini = hoy.Date;
                    if (fini < ini) continue;

                    // One row per NSS and bimester: when a worker appears in several contracts,
                    // only the first contract processed computes the figures, and later ones only
                    // add their id and number.
                    string clave = nss + "|" + bim;
                    if (filas.TryGetValue(clave, out var f0))
                    {
                        if (!f0.Contratos.Contains(k.Id)) { f0.Contratos.Add(k.Id); f0.ContratosNum.Add(k.Numero); }
                        continue;
                    }

                    var f = new Fila { Bimestre = bim, Nss = nss, Nombre = t.Nombre };
                    f.Contratos.Add(k.Id); f.ContratosNum.Add(k.Numero);

                    TrabajadorEba? efcB = null;
                    // EBA records are matched on the first ten NSS digits, so the eleven-digit
                    // check above must come first.
                    if (ebaPorBimestre.TryGetValue(bim, out var dic)) dic.TryGetValue(nss.Substring(0, 10), out efcB);

                    if (efcB != null)
                    {
                        f.Fuente = "EBA";
                        f.Dias = (int)Math.Round(efcB.Dias, 0);
                        decimal sdiEba = (decimal)efcB.Sdi;
                        f.PercepcionesFijas = Math.Round(sdiEba * f.Dias, 2);
                        // The daily salary reported is the EBA SDI capped at 25 UMA, while
                        // PercepcionesFijas multiplies the uncapped SDI by the rounded days.
                        f.SalarioNoExcedente = Math.Min(sdiEba, umbralInc);
                        f.Aportacion = Math.Round((decimal)efcB.AportPat, 2);
                        f.Amortizacion = Math.Round((decimal)efcB.Amortizacion, 2);
                        // A row counts as having credit when EBA gives a credit number or a
                        // positive amortization.
                        f.ConCredito = !string.IsNullOrEmpty(efcB.Credito) || efcB.Amortizacion > 0;
                    }
                    else if (sua != null)
                    {
                        f.Fuente = "SUA";
                        var vigencias = sua.Vigencias(nss);
                        // Periods from type 08 movements start on the movement date and last Dias
                        // days, e.g. 3 days from 10 May cover 10 to 12 May; those days are
                        // excluded below.
                        var diasMov = sua.Movimientos.Where(m => m.Nss == nss && m.TipoSua == "08" && m.Dias > 0)
                            .Select(m => (ini: m.Fecha.Date, fin: m.Fecha.Date.AddDays(m.Dias - 1))).ToList();
                        decimal efcPatronal = 0m;
                        int diasV = 0;
                        // Counts each day that lies in some SUA validity period and outside every
                        // 08 span, adding that day's SDI capped at 25 UMA, e.g. 10 days at 500
                        // give 5000.00 and an Aportacion of 250.00 at 5 percent.
                        for (var d = ini; d <= fini; d = d.AddDays(1))
                        {
                            if (!vigencias.Any(v => v.Desde <= d && (v.Hasta ?? System.DateTime.MaxValue) >= d)) continue;
                            if (diasMov.Any(x => x.ini <= d && x.fin >= d)) continue;
                            diasV++;
                            efcPatronal += Math.Min(sua.SdiEficazDiario(nss, d), umbralInc);
                        }
                        f.Dias = diasV;
                        f.PercepcionesFijas = Math.Round(efcPatronal, 2);
                        f.Aportacion = Math.Round(efcPatronal * 0.05m, 2);
                        f.SalarioNoExcedente = Math.Min(sua.SdiEficazDiario(nss, fini), umbralInc);

                        var asegurado = sua.Asegurados.FirstOrDefault(x => x.Nss == nss);
                        // Credit applies only if the insured person has a credit number, the
                        // discount start is on or before the row's last day, and at least one day
                        // was counted.
                        if (asegurado != null && !string.IsNullOrEmpty(asegurado.CreditoInfonavit)
                            && (asegurado.FechaDescuento == null || asegurado.FechaDescuento.Value.Date <= fini) && f.Dias > 0)
                        {
                            f.ConCredito = true;
                            // Calendar days in the bimester, e.g. 61 for May and June.
                            int diasTotalesBimestre = (int)(bFin - bIni).TotalDays + 1;
                            switch ((asegurado.TipoDescuento ?? "").Trim())
                            {
                                case "01":
                                    // Type 01 treats ValorDescuento as a percentage of the summed
                                    // capped SDI.
                                    f.Amortizacion = Math.Round(efcPatronal * asegurado.ValorDescuento / 100m, 2);
                                    break;
                                case "03":
                                    // Type 03 doubles ValorDescuento and scales it by days worked,
                                    // e.g. 1000 × 2 × 30 / 61 = 983.61.
                                    f.Amortizacion = Math.Round(asegurado.ValorDescuento * 2m * f.Dias / diasTotalesBimestre, 2);
                                    break;
                                case "02":
                                    // Type 02 multiplies ValorDescuento by UMA and days worked,
                                    // e.g. 2.5 × 100 × 30 = 7500.00.
                                    f.Amortizacion = Math.Round(asegurado.ValorDescuento * uma * f.Dias, 2);
                                    f.Avisos.Add("descuento de TIPO 02 (veces UMA); verificar valor");
                                    break;
                                default:
                                    f.Avisos.Add("tipo de descuento no contemplado (ni 01, 02 ni 03); verificar la amortizacion");
                                    break;
                            }
                            // The fixed 15 is added only after a positive amortization, so the
                            // default type and zero results stay at zero.
                            if (f.Amortizacion > 0) f.Amortizacion += 15m;
                        }
                    }
                    else
                    {
                        f.Fuente = "Sin datos";
                        f.Avisos.Add("sin movimiento EBA ni seleccion laboral: agregarlo a mano");
                    }

                    // Incapacity days come from the third item SUA returns for the same interval,
                    // whichever branch filled the row.
                    if (sua != null) f.DiasIncapacidad = sua.DiasConTipoEnRango(nss, ini, fini, false).Item3;

                    // Dias is set only in the EBA and SUA branches, so a Sin datos row always has
                    // zero days and goes to the warnings instead of being stored, which leaves its
                    // key free for a later contract.
                    if (f.Dias == 0 && f.Fuente == "Sin datos") r.Avisos.Add($"{t.Nombre} {nss} bimestre {bim}: sin movimiento ni antiguedad; agregarlo a mano o confiar en el integrador");
                    else filas[clave] = f;
                }
            }
        }

        // Rows sorted by bimester and then name; Archivos relies on this order for the workers
        // file and for the first bimester group in the contract head count.
        r.Filas = filas.Values.OrderBy(x => x.Bimestre).ThenBy(x => x.Nombre).ToList();
        r.AportacionSinCredito = r.Filas.Where(x => !x.ConCredito).Sum(x => x.Aportacion);
        r.AportacionConCredito = r.Filas.Where(x => x.ConCredito).Sum(x => x.Aportacion);
        r.Amortizacion = r.Filas.Sum(x => x.Amortizacion);

        if (string.IsNullOrEmpty(suj.RegistroStps)) r.Faltan.Add("registro STPS");
        if (SoloDigitos(suj.Telefono).Length < 10) r.Faltan.Add("telefono de 10 digitos");
        if (string.IsNullOrEmpty(suj.Calle) || CP(suj.CodigoPostal) == "N/A") r.Faltan.Add("calle o codigo postal");
        // The subject's employer registration must have exactly eleven letters or digits once
        // separators are removed.
        if (System.Text.RegularExpressions.Regex.Replace(suj.RegistroPatronal ?? "", @"[^0-9A-Za-z]", "").Length != 11) r.Faltan.Add("registro patronal IMSS de 28 digitos");
        foreach (var k in contratos)
        {
            if (k.Monto == null || k.Monto <= 0) r.Avisos.Add($"{k.Cliente}: contrato sin monto");
            if (string.IsNullOrEmpty(k.Calle) || CP(k.CodigoPostal) == "N/A") r.Faltan.Add($"domicilio de {k.Cliente}");
            // The client's registration is accepted with eleven digits or, failing that, eleven
            // letters and digits; otherwise only a warning is added.
            if (SoloDigitos(k.ClienteRegistroPatronal).Length != 11) { if (System.Text.RegularExpressions.Regex.Replace(k.ClienteRegistroPatronal ?? "", @"[^0-9A-Za-z]", "").Length != 11) r.Avisos.Add($"{k.Cliente}: registro patronal del cliente incompleto o inexistente"); }
        }
        // Each bimester without an EBA entry gets a warning, since its rows can only take credit
        // from SUA.
        foreach (string b in r.BimestresSinEmision) r.Avisos.Add($"bimestre {b} sin EBA: los trabajadores de ese bimestre no llevan credito");
        if (r.Filas.Any(x => x.Fuente == "EBA")) r.Avisos.Add("hay trabajadores sin datos: completar en la hoja Desglose");

        return r;
    }

    /// <summary>
    /// The workers file has a single heading line naming only the first bimester of the period.
    /// </summary>
    private static string Periodo(int b) => "Periodo del Bimestre que declara: " + b + "\r\n";

    private static string T2col(string s)
    {
        // Keeps ASCII letters and digits in upper case and accepts only exactly eleven, the same
        // test Calcular applies to employer registrations.
        string act = System.Text.RegularExpressions.Regex.Replace(s ?? "", @"[^0-9A-Za-z]", "").ToUpperInvariant();
        return act.Length == 11 ? act : "N/A";
    }

    /// <summary>
    /// Puts the three-byte UTF-8 byte order mark in front of the text.
    /// </summary>
    private static byte[] Utf8Bom(string s) =>
        new System.Text.UTF8Encoding(true).GetPreamble()
            .Concat(System.Text.Encoding.UTF8.GetBytes(s)).ToArray();

    /// <summary>
    /// Arma los tres archivos (patron, contratos y trabajadores): encabezado y una fila del formato en cada renglon,
    /// campos separados por coma, fin de linea CR LF, codificacion UTF-8 con BOM.
    /// </summary>
    public static (byte[] patronal, byte[] contratos, byte[] trabajadores) Archivos(Resultado r, Sujeto s, List<Contrato> contratos)
    {
        // The subject RFC is cut to 13 characters and repeated in all three files.
        string rfc = T(s.Rfc, 13);
        string patronal28 = T2col(s.RegistroPatronal);

        var sbPat = new System.Text.StringBuilder(EncabezadoPatronal);
        sbPat.Append(string.Join(",", new[]
        {
            r.Cuatrimestre.ToString(), r.Anio.ToString(), rfc,T(s.Nombre),T2(s.Correo), Tel(s.Telefono), patronal28,
            T(s.Calle,100), T(s.NumExterior,10), T(s.NumInterior,10), T(s.EntreCalle,100), T(s.YCalle,100),
            T(s.Colonia,100), CP(s.CodigoPostal), T(s.Municipio,100), T(s.Entidad,100),
            T(s.RepresentanteLegal), T(s.AdministradorUnico), string.IsNullOrEmpty(s.NumeroEscritura) ? "N/A" : T(s.NumeroEscritura,50),
            T(s.NotarioNombre), string.IsNullOrEmpty(s.NotarioNumero) ? "N/A" : T(s.NotarioNumero,10), Fecha(s.FechaEscritura),
            string.IsNullOrEmpty(s.FolioMercantil) ? "N/A" : T(s.FolioMercantil,50), Num(r.AportacionSinCredito), Num(r.AportacionConCredito), Num(r.Amortizacion),
            T2(s.RegistroStps),
        }));
        sbPat.Append("\r\n");

        var sbCtr = new System.Text.StringBuilder(EncabezadoContratos);
        foreach (var k in contratos)
        {
            // Head count is the number of rows of this contract in the earliest bimester that has
            // any; with no rows it falls back to the contract's worker list, and never goes below
            // 1, e.g. 4 rows in bimester 3 and 5 in bimester 4 give 4.
            int nTrab = Math.Max(1, r.Filas.Where(x => x.Contratos.Contains(k.Id)).GroupBy(x => x.Bimestre).Select(g => g.Count()).DefaultIfEmpty(k.Trabajadores.Count).First());
            sbCtr.Append(string.Join(",", new[]
            {
                r.Cuatrimestre.ToString(), r.Anio.ToString(), rfc,
                k.Numero,
                T(string.IsNullOrEmpty(s.TipoContrato) ? "N/A" : s.TipoContrato),
                T(k.Objeto), Num(k.Monto ?? 0), Fecha(k.Fin), Fecha(k.Inicio), Fecha(k.Fin), nTrab.ToString(),
                T(k.ClienteRfc,13), T(k.Cliente), T2col(k.ClienteRegistroPatronal), T(k.Calle,100), T(k.NumExterior,10),
                T(k.NumInterior,10), "N/A", "N/A",
                T(k.Colonia,100), CP(k.CodigoPostal), T(k.Municipio,100), T(k.Entidad,100),
                T2(k.Correo), Tel(k.Telefono),
            }));
            sbCtr.Append("\r\n");
        }

        // Rows here reuse the period, bimester and subject data, and take the address from the
        // first contract linked to each row.
        var sbTrab = new System.Text.StringBuilder(Periodo(r.Bimestres[0]));
        // Every row contract id came from this same list in Calcular, so the lookup below finds it
        // when the same list is passed to both methods.
        var porContrato = contratos.ToDictionary(k => k.Id);
        foreach (var f in r.Filas)
        {
            var k = porContrato[f.Contratos[0]];
            sbTrab.Append(string.Join(",", new[]
            {
                r.Cuatrimestre.ToString(), r.Anio.ToString(), f.Bimestre.ToString(), rfc,
                string.Join(" / ", f.ContratosNum), patronal28,
                f.Nss, T(k.Calle,100), T(k.NumExterior,10), T(k.NumInterior,10), T(k.Colonia,100),
                CP(k.CodigoPostal), T(k.Municipio,60), T(k.Entidad,60), "N/A",
                Num(f.PercepcionesFijas), f.DiasIncapacidad.ToString(), "N/A", Num(f.SalarioNoExcedente),
            }));
            sbTrab.Append("\r\n");
        }

        // The three texts are encoded separately, each with its own byte order mark, and returned
        // in subject, contracts, workers order.
        return (Utf8Bom(sbPat.ToString()), Utf8Bom(sbCtr.ToString()), Utf8Bom(sbTrab.ToString()));
    }
}
