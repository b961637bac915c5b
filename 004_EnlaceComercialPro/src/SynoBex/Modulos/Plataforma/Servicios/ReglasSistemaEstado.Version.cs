namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class ReglasSistemaEstado
{
    /// <summary>Texto de la version publicada de la app ("nombre (codigo): notas", notas cortadas a maxNotas); null sin codigo.</summary>
    public static string? VersionYaPublicada(string? versionCode, string? versionName, string? notas, int maxNotas)
    {
        if (string.IsNullOrWhiteSpace(versionCode)) return null;
        var texto = $"{versionName} ({versionCode})";
        if (string.IsNullOrWhiteSpace(notas)) return texto;
        return texto + ": " + (notas.Length > maxNotas ? notas[..maxNotas] : notas);
    }
}
