/*
 * Builds the exact bytes that an update notice's signature covers and checks a signature against
 * them through a verifier passed in by the caller, so the algorithm and key live outside this
 * class. Verificar reports every problem as a Resultado and never throws.
 */
using System.Text;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Verificación del aviso de actualización.
/// </summary>
public static class ManifiestoActualizacion
{
    /// <summary>Separador de dominio: impide reutilizar la firma en otro contexto.</summary>
    public const string Dominio = "ECP-UPDATE-V1";

    /// <summary>Mensaje canónico que se firma y se verifica. Espacios recortados y sha en minúsculas, para no
    /// invalidar la firma por un detalle de formato al recibir el manifiesto.</summary>
    public static byte[] Mensaje(string version, string url, string sha256)
    {
        // Example: version " 1.2 ", url "u", sha "ABC" give "ECP-UPDATE-V1|1.2|u|abc|"; the signer
        // must build exactly this string.
        string canon = $"{Dominio}|{version.Trim()}|{url.Trim()}|{sha256.Trim().ToLowerInvariant()}|";
        return Encoding.UTF8.GetBytes(canon);
    }

    public enum Resultado { SinFirma, Valida, Invalida }

    /// <summary>Verifica la firma con el delegado recibido, que toma (mensaje, firma).</summary>
    public static Resultado Verificar(string version, string url, string sha256, string firmaB64,
        Func<byte[], byte[], bool> verificar)
    {
        // Sin firma: se informa aparte de una firma inválida.
        if (string.IsNullOrWhiteSpace(firmaB64)) return Resultado.SinFirma;

        // Once a signature is present, a blank field counts as Invalida, not SinFirma.
        if (string.IsNullOrWhiteSpace(version) || string.IsNullOrWhiteSpace(url) || string.IsNullOrWhiteSpace(sha256))
            return Resultado.Invalida;

        byte[] sig;
        // Malformed base64 is reported as Invalida instead of raising FormatException.
        try { sig = Convert.FromBase64String(firmaB64.Trim()); }
        catch (FormatException) { return Resultado.Invalida; }

        // Any exception thrown by the delegate is treated as a failed verification.
        try { return verificar(Mensaje(version, url, sha256), sig) ? Resultado.Valida : Resultado.Invalida; }
        catch { return Resultado.Invalida; }
    }
}
