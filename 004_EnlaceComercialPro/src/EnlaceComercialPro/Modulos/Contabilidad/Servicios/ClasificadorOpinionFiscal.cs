/*
 * Classifies the extracted text of a tax-compliance opinion into a status, a detail message and an
 * optional validity date, then checks the taxpayer identifiers found in the text against the
 * expected one. Clasificar always runs ClasificarTexto first and only replaces or extends its
 * result when the identifier check finds something to report. ClasificarTexto parses the text with
 * a structured pattern when it can and otherwise weighs keywords in accent-stripped uppercase
 * text. ExtraerFechaEmision collects candidate dates written in three formats and returns the
 * latest one that passes a comparison with the current date. The regexes, ignore set and month
 * table are built once and shared read-only.
 */
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;
public static class ClasificadorOpinionFiscal
{
public const int VigenciaOpinionDias = 30;
private static readonly string[] TiposOpinion = new string[3] { nsj.dltz(19743), nsj.dltz(19744), nsj.dltz(19476) };
private static readonly Regex PatronOpinion = new Regex(nsj.dltz(29126), RegexOptions.Compiled);
private static readonly Regex PatronRfc = new Regex(nsj.dltz(29127), RegexOptions.Compiled);
private static readonly HashSet<string> RfcsIgnorados = new HashSet<string>(Despacho.ComparadorTextos(1))
{
nsj.dltz(29128),
nsj.dltz(29129),
nsj.dltz(29130),
nsj.dltz(29131)
};
/// <summary>
/// ExtraerFechaEmision turns a name's position in this array plus one into the month number, so the
/// entries must stay in calendar order.
/// </summary>
private static readonly string[] Meses;
static ClasificadorOpinionFiscal()
{
string[] meses = new string[(int)nsh.dltr(29)];
meses[0] = nsj.dltz(12637);
meses[1] = nsj.dltz(12638);
meses[2] = nsj.dltz(12639);
meses[3] = nsj.dltz(12640);
meses[4] = nsj.dltz(12641);
meses[5] = nsj.dltz(12642);
meses[6] = nsj.dltz(12643);
meses[7] = nsj.dltz(12644);
meses[8] = nsj.dltz(12645);
meses[(int)nsh.dltr(19)] = nsj.dltz(12646);
meses[(int)nsh.dltr(18)] = nsj.dltz(12647);
meses[(int)nsh.dltr(28)] = nsj.dltz(12648);
Meses = meses;
}
public static bool EsOpinion(string tipo)
{
// Null becomes empty, and the value is trimmed and upper-cased before the exact lookup, so casing
// and surrounding spaces in the type code do not matter.
return TiposOpinion.Contains((tipo ?? "").Trim().ToUpperInvariant());
}
public static string EtiquetaEstatus(string e)
{
	// The checks run in a fixed order and the first match decides the label; a value that matches
	// none of them gets the final fallback label.
	if (!Despacho.TextosDistintos(e, nsj.dltz(19720), 1))
	{
		if (!Despacho.TextosDistintos(e, nsj.dltz(19719), 1))
		{
			if (Despacho.TextosDistintos(e, nsj.dltz(3844), 1))
			{
				return nsj.dltz(29089);
			}
			return nsj.dltz(29088);
		}
		return nsj.dltz(29090);
	}
	return nsj.dltz(29091);
}
private static string QuitarAcentos(string s)
{
// Decomposing to FormD splits an accented letter into its base letter plus a combining mark, and
// the loop drops those marks, so "é" becomes "E"; null input gives an empty string.
string source = (s ?? "").ToUpperInvariant().Normalize(NormalizationForm.FormD);
StringBuilder stringBuilder = new StringBuilder();
foreach (char item in source)
{
	if (Despacho.CategoriaUnicode(item, 0) != UnicodeCategory.NonSpacingMark)
	{
		stringBuilder.Append(item);
	}
}
return stringBuilder.ToString();
}
public static (string Estatus, string Detalle, DateTime? Vigencia) Clasificar(string texto, string tipo, string rfcEsperado)
{
(string, string, DateTime?) tuple = ClasificarTexto(texto, tipo);
// The identifier check runs only when rfcEsperado passes this guard; otherwise the text
// classification is returned as is.
if (!Despacho.ReglaTexto(rfcEsperado, 0))
{
string val = (texto ?? "").ToUpperInvariant();
Match match = PatronOpinion.Match(val);
// An identifier captured by the opinion pattern takes precedence; only when that pattern fails are
// all generic matches used, minus RfcsIgnorados and duplicates. The text is upper-cased but
// rfcEsperado is not, so the comparison below is exact and case-sensitive.
List<string> list = (match.Success ? new List<string> { match.Groups[1].Value } : (from m in PatronRfc.Matches(val)
select m.Groups[1].Value into x
where !RfcsIgnorados.Contains(x)
select x).Distinct().ToList());
// The mismatch result replaces the status and detail but keeps the validity date from the text
// classification; the message lists at most the first three identifiers found.
if (list.Count > 0 && !list.Contains(rfcEsperado))
{
	string item = nsj.dltz(19718);
	DefaultInterpolatedStringHandler handler = new DefaultInterpolatedStringHandler((int)nsh.dltr(3581), 2);
	handler.AppendLiteral(nsj.dltz(29092));
	handler.AppendFormatted(Despacho.UnirTextos(nsj.dltz(3701), list.Take(3), 0));
	handler.AppendLiteral(nsj.dltz(29093));
	handler.AppendFormatted(rfcEsperado);
	handler.AppendLiteral(nsj.dltz(29094));
	return (item, handler.ToStringAndClear(), tuple.Item3);
}
// When no identifier is found at all, the status is kept and only a note is appended to the
// detail.
if (list.Count == 0 && Despacho.ReglaTexto(tipo, (int)nsh.dltr(3578)))
{
	ref string item2 = ref tuple.Item2;
	item2 = Despacho.ConcatenarTexto(item2, nsj.dltz(29095), 0);
}
}
return tuple;
}
private static (string, string, DateTime?) ClasificarTexto(string texto, string tipo)
{
string s = QuitarAcentos(texto);
string text = (tipo ?? "").Trim().ToUpperInvariant();
if (Despacho.ReglaTexto(text, (int)nsh.dltr(3578)))
{
	// Groups 3, 4 and 5 hold day, month and year, and group 6 holds the verdict word.
	Match match = PatronOpinion.Match((texto ?? "").ToUpperInvariant());
	if (match.Success)
	{
		DateTime? nullable2;
		try
		{
			// An impossible combination such as month 13 makes the constructor throw, and the
			// catch leaves the validity null instead of failing the classification.
			DateTime? nullable = new DateTime(Despacho.EnteroDeTexto(match.Groups[5].Value, 0), Despacho.EnteroDeTexto(match.Groups[4].Value, 0), Despacho.EnteroDeTexto(match.Groups[3].Value, 0));
			nullable2 = nullable;
		}
		catch
		{
			nullable2 = null;
		}
		DateTime? vigencia = nullable2;
		string text2;
		if (!vigencia.HasValue)
		{
			text2 = "";
		}
		else
		{
			DefaultInterpolatedStringHandler handler = new DefaultInterpolatedStringHandler((int)nsh.dltr(366), 2);
			handler.AppendLiteral(nsj.dltz(29096));
			handler.AppendFormatted(vigencia.Value, nsj.dltz(3677));
			handler.AppendLiteral(nsj.dltz(21773));
			handler.AppendFormatted(vigencia.Value.AddDays(BitConverter.Int64BitsToDouble(nsh.dltr(5362))), nsj.dltz(3677));
			handler.AppendLiteral(nsj.dltz(8764));
			text2 = handler.ToStringAndClear();
		}
		string value = match.Groups[6].Value;
		// The verdict word is tested in a fixed order, and any value that matches neither test
		// falls through to the unclear status.
		if (!Despacho.TextosDistintos(value, nsj.dltz(22134), 1))
		{
			if (Despacho.TextosDistintos(value, nsj.dltz(8614), 1))
			{
				return (nsj.dltz(19719), Despacho.ConcatenarTexto(nsj.dltz(29098), text2, 0), vigencia);
			}
			return (nsj.dltz(19718), s.Contains(nsj.dltz(29099)) ? Despacho.ConcatenarTexto(nsj.dltz(29102), text2, 0) : Despacho.TextoDeCuatroTextos(nsj.dltz(29100), match.Groups[6].Value, nsj.dltz(29101), text2, 0), vigencia);
		}
		return (nsj.dltz(19720), Despacho.ConcatenarTexto(nsj.dltz(29097), text2, 0), vigencia);
	}
	string source = s;
	string[] array = new string[3]
	{
		nsj.dltz(29103),
		nsj.dltz(29104),
		nsj.dltz(29105)
	};
	// Only the first occurrence of each marker counts, and the cut is made only when it lies past
	// the threshold, so a marker that first appears too early is ignored even if it appears again
	// later. Each later search runs on the already shortened text.
	foreach (string value2 in array)
	{
		int num = source.IndexOf(value2, StringComparison.Ordinal);
		if (num > (int)nsh.dltr(5389))
		{
			source = source.Substring(0, num);
		}
	}
	// flag and flag2 are opposing indicators; flag2 can also be raised by an extra keyword that is
	// accepted only for one document type.
	bool flag = Despacho.TextosDistintos(source, nsj.dltz(29106), 2);
	bool flag2 = Despacho.TextosDistintos(source, nsj.dltz(29107), 2) || Despacho.TextosDistintos(text, nsj.dltz(19476), 1) && Despacho.TextosDistintos(source, nsj.dltz(29108), 2);
	// The plain substring fallback applies only when neither pattern matched, and it decides only
	// when exactly one of the two substrings is present.
	if (!flag && !flag2)
	{
		bool flag3 = source.Contains(nsj.dltz(19717));
		bool flag4 = source.Contains(nsj.dltz(19716));
		if (flag3 && !flag4)
		{
			flag = true;
		}
		else if (flag4 && !flag3)
		{
			flag2 = true;
		}
	}
	// Conflicting indicators give the same status that Clasificar uses for an identifier mismatch.
	if (flag && flag2)
	{
		return (nsj.dltz(19718), nsj.dltz(29109), Despacho.FechaDeTexto(texto, 1));
	}
	if (flag)
	{
		return (nsj.dltz(19719), (!s.Contains(nsj.dltz(29110))) ? (nsj.dltz(29111)) : (nsj.dltz(29112)), Despacho.FechaDeTexto(texto, 1));
	}
	// These checks run in order, so the keyword tests below are reached only when no earlier
	// branch has returned.
	if (!flag2 && source.Contains(nsj.dltz(29099)))
	{
		return (nsj.dltz(19718), nsj.dltz(29113), Despacho.FechaDeTexto(texto, 1));
	}
	if (Despacho.TextosDistintos(source, nsj.dltz(29114), 2))
	{
		return (nsj.dltz(19718), nsj.dltz(29115), Despacho.FechaDeTexto(texto, 1));
	}
	if (flag2)
	{
		DateTime? nullable = Despacho.FechaDeTexto(texto, 1);
		string text3 = ((!source.Contains(nsj.dltz(19716))) ? (nsj.dltz(29116)) : (nsj.dltz(29117)));
		// When a date is found, the detail shows the range from that date to its computed end, and
		// the validity is truncated to the date part.
		if (nullable.HasValue)
		{
			string item = nsj.dltz(19720);
			DefaultInterpolatedStringHandler handler = new DefaultInterpolatedStringHandler((int)nsh.dltr(366), 3);
			handler.AppendFormatted(text3);
			handler.AppendLiteral(nsj.dltz(29096));
			handler.AppendFormatted(nullable.Value, nsj.dltz(3677));
			handler.AppendLiteral(nsj.dltz(21773));
			handler.AppendFormatted(nullable.Value.AddDays(BitConverter.Int64BitsToDouble(nsh.dltr(5362))), nsj.dltz(3677));
			handler.AppendLiteral(nsj.dltz(8764));
			string value3 = handler.ToStringAndClear();
			return (item, value3, nullable.Value.Date);
		}
		return (nsj.dltz(19720), Despacho.ConcatenarTexto(text3, nsj.dltz(29118), 0), (DateTime?)null);
	}
	if (s.Contains(nsj.dltz(29119)))
	{
		return (nsj.dltz(19718), nsj.dltz(29120), (DateTime?)null);
	}
	return (nsj.dltz(19718), nsj.dltz(29121), (DateTime?)null);
}
// When the type check at the top fails, the text is not examined at all and a fixed result is
// returned.
return (nsj.dltz(19720), nsj.dltz(29122), (DateTime?)null);
}
public static DateTime? ExtraerFechaEmision(string texto)
{
string text = texto ?? "";
List<DateTime> cands = new List<DateTime>();
void AgregarCandidato(int y, int mo, int d)
{
// The range check rejects the obvious cases, and the constructor catch drops dates that cannot
// exist, such as day 31 in a 30-day month.
if (mo >= 1 && mo <= (int)nsh.dltr(29) && d >= 1 && d <= (int)nsh.dltr(1291))
{
	try
	{
		cands.Add(new DateTime(y, mo, d));
	}
	catch
	{
	}
}
}
foreach (Match item in Despacho.CoincidenciasRegex(text, nsj.dltz(29123), 0))
{
AgregarCandidato(Despacho.EnteroDeTexto(item.Groups[1].Value, 0), Despacho.EnteroDeTexto(item.Groups[2].Value, 0), Despacho.EnteroDeTexto(item.Groups[3].Value, 0));
}
foreach (Match item2 in Despacho.CoincidenciasRegex(text, nsj.dltz(29124), 0))
{
// This format lists day, month and year, so the groups are passed in reverse order compared with
// the first format.
AgregarCandidato(Despacho.EnteroDeTexto(item2.Groups[3].Value, 0), Despacho.EnteroDeTexto(item2.Groups[2].Value, 0), Despacho.EnteroDeTexto(item2.Groups[1].Value, 0));
}
string input = QuitarAcentos(text);
foreach (Match item3 in Despacho.CoincidenciasRegex(input, nsj.dltz(29125), 0))
{
// Array.IndexOf matches exactly, which works here because the input is already upper-cased and
// stripped of accents; an unknown month name is skipped.
int num = Array.IndexOf(Meses, item3.Groups[2].Value);
if (num >= 0)
{
	AgregarCandidato(Despacho.EnteroDeTexto(item3.Groups[3].Value, 0), num + 1, Despacho.EnteroDeTexto(item3.Groups[1].Value, 0));
}
}
DateTime hoy = Despacho.AhoraLocal(1);
// Only candidates that pass the comparison with the current date are kept, and the latest of them
// wins; with none left the result is null.
List<DateTime> list = cands.Where((DateTime d) => Despacho.CompararFechas(d, hoy, 0)).ToList();
return (list.Count <= 0) ? null : list.Max();
}
}
