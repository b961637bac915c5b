/*
 * Normalizes account codes and picks which written form of a code already exists. Candidatos
 * builds an ordered list without duplicates, and Resolver returns the first candidate found in
 * codigosExistentes, or null.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;
public static class CodigoCuentaContabilidad
{
public static string SinSeparadores(string codigo)
{
// Everything that is not a letter or digit is removed, so "101-01.002" becomes "10101002".
return new string((codigo ?? string.Empty).Where(char.IsLetterOrDigit).ToArray());
}
public static List<string> Candidatos(string numCta, string numCtaAlias)
{
List<string> l = new List<string>();
Agregar(numCta, ref l);
Agregar(numCtaAlias, ref l);
Agregar(Despacho.RecortarTexto(numCtaAlias, (int)nsh.dltr(5354)), ref l);
Agregar(Despacho.RecortarTexto(numCta, (int)nsh.dltr(5354)), ref l);
return l;
}
public static string? Resolver(string numCta, string numCtaAlias, ICollection<string> codigosExistentes)
{
return Despacho.ListaCuentas(numCta, numCtaAlias, 1).FirstOrDefault(codigosExistentes.Contains);
}
private static void Agregar(string? s, ref List<string> l)
{
	// Values are trimmed, and empty values and exact duplicates are skipped, so the list keeps the
	// order in which each value first appeared.
	s = (s ?? string.Empty).Trim();
	if (s.Length > 0 && !l.Contains(s))
	{
		l.Add(s);
	}
}
}
