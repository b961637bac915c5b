/*
 * Checks, for each payroll role, which company concept it uses and whether that concept's SAT code
 * is one the role accepts. EstadoAsync loads the company catalogue through CatalogoAsync and reads
 * the numbers configured by key from the commercial database. It works out the ISR number with
 * IsrNumeroAsync, then walks Roles in order to build one RolEstado per role, with a status and,
 * for editable roles, a proposed concept. Validar checks a typed number against the same catalogue
 * list. Nothing is cached, so every call reads the databases again.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Catálogo de los CONCEPTOS POR ROL de la nómina: qué concepto de la empresa ocupa
/// cada rol y si su sat coincide con el que exige la receta.
/// </summary>
public static class NominaRolesConcepto
{
    /// <summary>
    /// Los roles del catálogo. Defecto = el número de referencia del concepto. Clave = la
    /// clave con la que se configura el número; null si el rol no se configura por clave.
    /// </summary>
    public sealed record RolDef(
        string Rol,
        string Nombre,
        char Tipo,
        int Defecto,
        string[] Sat,
        string? Clave,
        bool Editable,
        string Uso);

    /// <summary>
    /// The order of this list is the order of EstadoAsync's result. The order inside each Sat array
    /// is the preference order used to rank candidates. Tipo is compared as a one-letter string
    /// against Concepto.Tipo. Only roles with a Clave can be configured by key, and every such role
    /// here is also Editable. The ISR entry is picked out by its exact Rol text, so renaming it
    /// changes how its number is chosen.
    /// </summary>
    public static readonly IReadOnlyList<RolDef> Roles =
    [
        new("Sueldo (MX)", "Sueldo", 'P', 46, ["001"], "Mx-Sueldo", true, "XML"),
        new("Compensación de Impuestos (MX)", "Compensación de Impuestos", 'P', 47,
            ["002"], "Mx-Compensación-Imp", true, "XML"),
        new("Bonos (MX)", "Bonos", 'P', 35, ["005"], "Mx-Bonos", true, "XML"),
        new("Horas Extras (MX)", "Horas Extras", 'P', 26, ["019", "010", "020"],
            "Mx-Horas Extras", true, "XML"),
        new("Descanso Laborado (MX)", "Descanso Laborado", 'P', 38, ["020", "010"],
            "Mx-Descanso Laborado", true, "XML"),
        new("Faltas (MX)", "Faltas", 'P', 8, ["002"], "Mx-Faltas", true, "XML"),
        new("Incapacidades IMSS (MX)", "Incapacidades IMSS", 'P', 43, ["014"],
            "Mx-Incapacidades-IMSS", true, "XML"),
        new("Premio Puntualidad (MX)", "Premio Puntualidad", 'P', 10, ["029"],
            "Mx-Premio Puntualidad", true, "XML"),
        new("PDD (MX)", "PDD", 'P', 1, ["002"], null, false,
            "Solo coincidencia del SAT"),
        new("Prima de Antigüedad (MX)", "Prima de Antigüedad", 'P', 3, ["002"], null,
            false, "Solo coincidencia del SAT"),
        new("ISR (reforma 2025) (MX)", "ISR (reforma 2025)", 'P', 0, ["045"], null,
            false, "Solo coincidencia del SAT"),
        new("Vacaciones (MX)", "Vacaciones", 'D', -10, ["002"], null,
            false, "Solo coincidencia del SAT"),
        new("PHD (MX)", "PHD", 'D', -20, ["020"], null, false,
            "Solo coincidencia del SAT"),
        new("P019 — Prima Dominical (MX)", "P019 — Prima Dominical", 'D', 18, ["021"],
            null, false, "Solo coincidencia del SAT"),
    ];

    /// <summary>Concepto del catálogo de la empresa.</summary>
    public sealed class Concepto
    {
        public int Id { get; set; }
        public string Tipo { get; set; } = "";
        public int Numero { get; set; }
        public string Descripcion { get; set; } = "";
        /// <summary>
        /// An empty Sat counts as "no SAT": EstadoAsync never marks such a concept Distinto.
        /// </summary>
        public string Sat { get; set; } = "";
        public bool Automatico { get; set; }
    }

    /// <summary>
    /// Una perspectiva contra la empresa: el concepto actual, si coincide con el SAT y qué
    /// concepto le toca.
    /// </summary>
    public sealed class RolEstado
    {
        public string Rol { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Tipo { get; set; } = "";
        public bool Editable { get; set; }
        public string Uso { get; set; } = "";
        /// <summary>El sat que la receta exige para ese rol.</summary>
        public string SatEsperada { get; set; } = "";
        /// <summary>Número del concepto que usa la perspectiva: el configurado o, si no hay, el de referencia.</summary>
        public int? Numero { get; set; }
        public string? Descripcion { get; set; }
        /// <summary>Sat real del concepto usado, o null si no existe.</summary>
        public string? Sat { get; set; }
        /// <summary>Ok | Incompleto | Distinto.</summary>
        public string Estado { get; set; } = "Ok";
        /// <summary>Por qué no coincide.</summary>
        public string? Motivo { get; set; }
        /// <summary>Concepto que la empresa TIENE y que le tocaría al rol; null si ya coincide o no hay candidato.</summary>
        public int? Propuesta { get; set; }
        public string? PropuestaDescripcion { get; set; }

        /// <summary>Si el número sale de la configuración por clave y no del de referencia.</summary>
        public bool Configurado { get; set; }
    }

    /// <summary>
    /// Catálogo de conceptos de la empresa.
    /// </summary>
    public static async Task<List<Concepto>> CatalogoAsync(SqlConnection nom) =>
        (await ConceptosNominaDatos.CatalogoAsync<Concepto>(
            nom,
            await nom.ExecuteScalarAsync<int?>(ConceptosNominaSql.ConceptosFelNominaXmlSql) == 1)).ToList();

    /// <summary>
    /// El concepto que se usa para el ISR en esta empresa: el único automático de los dos
    /// posibles; si no lo hay, el que indica la configuración; y si no, el alterno cuando
    /// existe en el catálogo.
    /// </summary>
    public static async Task<int> IsrNumeroAsync(SqlConnection nom, List<Concepto> cat)
    {
        // For example, if only the Normal concept is automatic, the list is [Normal] and it wins
        // at once. If both or neither are automatic, the count is not 1 and the decision falls
        // through to the configuration.
        List<int> automaticos = cat
            .Where(c => c.Tipo == "P"
                && (c.Numero == (int)NominaConceptosSincronizador.Percepciones.Normal
                    || c.Numero == (int)NominaConceptosSincronizador.Percepciones.IsrModelo)
                && c.Automatico)
            .Select(c => c.Numero)
            .ToList();
        if (automaticos.Count == 1)
            return automaticos[0];

        // Any failure of this query is swallowed, so the method still returns a number from the
        // catalogue alone.
        try
        {
            // Only a scalar of exactly 1 selects Normal; null or any other value moves on to the
            // catalogue check.
            if (await nom.ExecuteScalarAsync<int?>(ConceptosNominaSql.IsrFelSql) == 1)
                return (int)NominaConceptosSincronizador.Percepciones.Normal;
        }
        catch
        {
            // Sin la configuración se decide por el catálogo.
        }

        // The fallback prefers IsrModelo only if a P concept with that number exists; otherwise it
        // defaults to Normal, even if Normal is missing, which EstadoAsync then reports as
        // Incompleto.
        return cat.Any(c => c.Tipo == "P" && c.Numero == (int)NominaConceptosSincronizador.Percepciones.IsrModelo)
            ? (int)NominaConceptosSincronizador.Percepciones.IsrModelo
            : (int)NominaConceptosSincronizador.Percepciones.Normal;
    }

    /// <summary>Estado de cada rol contra la empresa. <paramref name="ecp"/> = base
    /// comercial (números configurados por clave); <paramref name="nom"/> = base de la
    /// nómina (catálogo de conceptos).</summary>
    public static async Task<List<RolEstado>> EstadoAsync(SqlConnection ecp, SqlConnection nom)
    {
        // The catalogue is read once and shared by the ISR decision and by every role below.
        List<Concepto> cat = await CatalogoAsync(nom);
        // Rol -> número configurado. Solo consultamos las filas cuya clave corresponde a
        // la perspectiva (y no al propio ISR, que no se configura por clave), para que el
        // Dictionary tenga una sola entrada por clave.
        List<string> claves = Roles.Where(r => r.Clave is not null).Select(r => r.Clave!).ToList();
        // ToDictionary throws if two returned rows share a key, ignoring case, so the stored keys
        // must be unique.
        var numeros = (await NominaRolesConceptoDatos.NumerosPorClaveAsync(ecp, claves))
            .ToDictionary(x => x.Clave, x => x.Numero, StringComparer.OrdinalIgnoreCase);
        int isrNumero = await IsrNumeroAsync(nom, cat);

        var resultado = new List<RolEstado>();
        foreach (RolDef r in Roles)
        {
            var s = new RolEstado
            {
                Rol = r.Rol,
                Nombre = r.Nombre,
                Tipo = r.Tipo.ToString(),
                Editable = r.Editable,
                Uso = r.Uso,
                SatEsperada = string.Join(" o ", r.Sat),
            };
            // The ISR role always takes the computed ISR number, since it has no Clave to override
            // it. Every other role starts from its reference number.
            int? num = r.Rol == "ISR (reforma 2025) (MX)" ? isrNumero : r.Defecto;
            // A configured value replaces the reference only if it parses as a positive integer.
            // For Sueldo, "52" gives 52 with Configurado true, while "0" or text leaves 46.
            if (r.Clave is not null && numeros.TryGetValue(r.Clave, out string? configurado)
                && int.TryParse(configurado, out int cfg) && cfg > 0)
            {
                num = cfg;
                s.Configurado = true;
            }
            s.Numero = num;

            // If several concepts share this type and number, the first one in catalogue order is
            // used.
            Concepto? actual = cat.FirstOrDefault(x => x.Tipo == r.Tipo.ToString() && x.Numero == num);
            if (actual is null)
            {
                s.Estado = "Incompleto";
                s.Motivo = $"no existe ningún concepto {s.Tipo}{num}.";
            }
            else
            {
                s.Descripcion = actual.Descripcion;
                s.Sat = actual.Sat;
                // A Horas Extras concept with SAT "010" stays Ok. One with "001" becomes Distinto,
                // with the reason "el sat es 001, la receta exige 019 o 010 o 020."
                if (actual.Sat.Length > 0 && !r.Sat.Contains(actual.Sat))
                {
                    s.Estado = "Distinto";
                    s.Motivo = $"el sat es {actual.Sat}, la receta exige {s.SatEsperada}.";
                }
            }

            // Primero el concepto con el número de referencia y un sat de la familia; si
            // no lo hay, cualquiera de la familia, por el orden de preferencia de sus sat.
            if (s.Estado != "Ok" && r.Editable)
            {
                // Non-editable roles never get a proposal, because their number cannot be
                // configured.
                Concepto? candidato = cat.FirstOrDefault(x =>
                    x.Tipo == s.Tipo
                    && x.Numero == r.Defecto
                    && r.Sat.Contains(x.Sat));
                // Ranking example for Horas Extras: P30 with "010", P12 with "020" and P40 with
                // "019" give P40, because "019" comes first in the list. Ties on the same SAT go
                // to the lower number.
                candidato ??= cat
                    .Where(x => x.Tipo == s.Tipo && r.Sat.Contains(x.Sat))
                    .OrderBy(x => Array.IndexOf(r.Sat, x.Sat))
                    .ThenBy(x => x.Numero)
                    .FirstOrDefault();
                // No proposal is made when the best candidate has the number already in use.
                if (candidato is not null && candidato.Numero != num)
                {
                    s.Propuesta = candidato.Numero;
                    s.PropuestaDescripcion = candidato.Descripcion;
                }
            }
            resultado.Add(s);
        }
        return resultado;
    }

    /// <summary>
    /// Valida el número tecleado para un rol: el rol se configura, el número está en
    /// rango y existe en el catálogo de la empresa.
    /// <c>null</c> si está bien; si no, el mensaje que se le muestra al usuario.
    /// </summary>
    public static string? Validar(RolDef r, int numero, List<Concepto> cat)
    {
        // The checks run in a fixed order, and the first failure decides the message. The SAT of
        // the chosen concept is not checked here; EstadoAsync reports it later.
        if (!r.Editable)
            return $"{r.Nombre} no se configura: el XML no usa ese concepto.";
        // The allowed range is 1 to Syncronizador.MaxNumeroConcepto, both inclusive.
        if (numero < 1 || numero > Syncronizador.MaxNumeroConcepto)
            return $"{r.Nombre}: el número del concepto está fuera del rango permitido.";
        // The concept must exist with the role's own type; a concept with the same number but the
        // other type does not count.
        if (cat.Any(c => c.Tipo == r.Tipo.ToString() && c.Numero == numero))
            return null;
        return $"{r.Nombre}: no existe ningún concepto {r.Tipo}{numero} en el catálogo.";
    }
}
