/*
 * The prompts and rules of the report studio's AI drafting, written from their caller
 * (EstudioIaServicio): whether a text AI is configured, the system and user prompts for a first
 * draft and for one correction round, and which known source a drafted query reads.
 */
using System.Text;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class EstudioIa
{
    public const int MaxTablasEnPrompt = 150;
    public const string IaNoConfigurada = "La IA no está configurada: registra la clave del proveedor de IA para generar reportes.";
    public const string SystemPromptEstudio = "Eres un analista de datos que escribe UNA sola consulta SELECT de T-SQL para SQL Server. Usa solo las fuentes y columnas dadas. Devuelve solo el SQL, sin explicación.";
    public const string SystemPromptCorreccion = "Corriges una consulta SELECT de T-SQL para que use solo las columnas dadas. Devuelve solo el SQL, sin explicación.";

    public static bool IaConfigurada(IConfiguration cfg) => IaProviderInfo.TextoDisponible(cfg);

    public static string PromptSistemaSql(string catalogo, IReadOnlyCollection<string> tablas, string? fuente, IReadOnlyCollection<string>? columnas, string prompt)
    {
        var sb = new StringBuilder();
        if (!string.IsNullOrWhiteSpace(catalogo)) sb.Append("Fuentes relacionadas:\n").Append(catalogo).Append("\n\n");
        sb.Append("Fuentes disponibles: ").Append(string.Join(", ", tablas)).Append("\n\n");
        if (!string.IsNullOrWhiteSpace(fuente))
        {
            sb.Append("Fuente elegida: ").Append(fuente).Append('\n');
            if (columnas is { Count: > 0 }) sb.Append("Columnas: ").Append(string.Join(", ", columnas)).Append('\n');
            sb.Append('\n');
        }
        return sb.Append("Reporte pedido: ").Append(prompt).ToString();
    }

    public static string PromptCorreccionSql(string fuente, IEnumerable<string> columnas, string sql, string prompt) =>
        "Reporte pedido: " + prompt + "\nLa consulta lee " + fuente + ", cuyas columnas son: " + string.Join(", ", columnas)
        + "\nCorrige esta consulta para que use solo esas columnas:\n" + sql;

    /// <summary>The first source named after FROM or JOIN that is one of the known sources, or null.</summary>
    public static string? FuenteAlterna(IEnumerable<string> tablas, string sql)
    {
        var conocidas = new HashSet<string>(tablas, StringComparer.OrdinalIgnoreCase);
        foreach (Match m in Regex.Matches(sql ?? "", @"\b(?:FROM|JOIN)\s+([\[\]\w\.]+)", RegexOptions.IgnoreCase))
        {
            var nombre = m.Groups[1].Value.Replace("[", "").Replace("]", "");
            if (conocidas.Contains(nombre)) return nombre;
            var corto = nombre.Split('.')[^1];
            if (conocidas.Contains(corto)) return corto;
        }
        return null;
    }
}
