/*
 * Maps a company and evidence id to folders under a fixed root. A per-company folder is used for
 * writing, deleting and, by default, reading. An older shared folder keyed by id alone is read
 * only when the caller asks for it. HayVariasEmpresasEnBoveda inspects the root's subfolders to
 * tell whether more than one company has stored evidence.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Bóveda de evidencias CR.
///
/// Zona por empresa: `C:\EnlaceComercialPro\Evidencias_CR\{empresa}\{idEvidencia}\...`
/// Zona legacy (anterior a la separación por empresa): `C:\EnlaceComercialPro\Evidencias_CR\{idEvidencia}\...`
///
/// El aislamiento por empresa hace que un id de evidencia de otra empresa nunca resuelva a
/// un fichero de esta sección.
/// </summary>
public static class EvidenciasVault
{
    public const string Raiz = @"C:\EnlaceComercialPro\Evidencias_CR";

    // Empresa normalizada: sin caracteres que permitan salir de la bóveda.
    private static string Empr(string empresa)
        => Regex.Replace(string.IsNullOrWhiteSpace(empresa) ? "ES" : empresa, @"[^A-Za-z0-9_-]", "_");

    /// <summary>Carpeta de ESCRITURA de una evidencia CR.</summary>
    public static string DirEscritura(string empresa, int id)
        => Path.Combine(Raiz, Empr(empresa), id.ToString());

    /// <summary>
    /// Carpeta de BORRADO. Siempre la de la empresa: nunca recurre a la zona legacy.
    /// </summary>
    public static string DirBorrado(string empresa, int id)
        => DirEscritura(empresa, id);

    /// <summary>Carpeta de la zona LEGACY (evidencias anteriores a la separación). Solo lectura.</summary>
    public static string DirLegacy(int id)
        => Path.Combine(Raiz, id.ToString());

    /// <summary>
    /// Carpeta de LECTURA.
    ///
    /// Orden:
    ///  0. Zona de la EMPRESA de la evidencia.
    ///  1. Zona legacy SOLO si <paramref name="permitirLegada"/> es true.
    /// Si ninguna existe, se devuelve la de la empresa.
    /// </summary>
    public static string DirLectura(string empresa, int id, bool permitirLegada = false)
    {
        // Empr turns a null or blank company into ES and every character other than a letter,
        // digit, underscore or hyphen into an underscore, so "ACME S.L." becomes ACME_S_L_ and
        // "..\X" becomes ___X.
        var pri = DirEscritura(empresa, id);
        // For company ACME and id 42, an existing Raiz\ACME\42 wins whatever permitirLegada says.
        if (Directory.Exists(pri)) return pri;

        // La zona legacy solo se consulta si el llamador lo pide expresamente.
        if (!permitirLegada) return pri;

        var leg = DirLegacy(id);
        // The legacy folder is found by id alone, so with permitirLegada any company without its
        // own folder 42 reads Raiz\42 if that exists.
        if (Directory.Exists(leg)) return leg;

        // The result is never null: when neither folder exists the company path comes back, so
        // callers must check existence themselves.
        return pri;
    }

    /// <summary>
    /// ¿La bóveda de evidencias tiene carpetas de más de una empresa?
    ///
    /// Las carpetas con nombre solo numérico son evidencias de la zona legacy y no cuentan
    /// como empresa. Si no se puede comprobar, se asume que sí.
    /// </summary>
    public static bool HayVariasEmpresasEnBoveda()
    {
        try
        {
            // With no root there is no evidence at all, so the answer is false rather than the
            // true assumed on errors.
            if (!Directory.Exists(Raiz)) return false;
            // Only direct subfolder names are examined, so an all-digit name such as 42 is a
            // legacy evidence folder, while ES, ACME or 42A count as companies.
            var empresas = Directory.GetDirectories(Raiz)
                .Select(d => Path.GetFileName(d))
                .Where(n => !string.IsNullOrEmpty(n) && !n.All(char.IsDigit));
            // Two company folders give true, while one company plus any number of legacy folders
            // gives false.
            return empresas.Count() > 1;
        }
        catch
        {
            // No se puede comprobar (acceso a la carpeta, E/S) → se asume que sí.
            return true;
        }
    }
}
