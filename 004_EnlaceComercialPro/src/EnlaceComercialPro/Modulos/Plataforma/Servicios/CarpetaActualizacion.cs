/*
 * Prepares a staging folder for installer updates that only SYSTEM and Administrators can reach,
 * and gives installer files names that cannot be predicted. Preparar first uses Propietario to
 * check any folder already at the path, and removes it if it is a reparse point or has another
 * owner. It then writes a protected DACL, reads it back and checks it with Privada, and only then
 * empties the folder. NombreInstalador works on its own. The two well-known SID fields are shared
 * by the checks and by the ACL builder.
 */
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Protected staging folder for updates. The folder is never reused as found: if it is a reparse point or is not owned
/// by <c>SYSTEM</c> or <c>Administrators</c>, it is deleted and re-created with an explicit, protected ACL.
/// </summary>
[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public static class CarpetaActualizacion
{
    /// <summary>Default protected staging directory on Windows, under <c>%ProgramFiles%</c>.</summary>
    public static string RutaPredeterminada => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
        "Enlace Comercial Pro",
        @"Logs\actualizacion");

    /// <summary>
    /// Re-creates the staging folder protected: removes whatever was there before (reparse point, or a folder not owned
    /// by <c>SYSTEM</c>/<c>Administrators</c>) and applies explicit ACLs without inheritance (<c>PROTECTED</c>):
    /// <c>Administrators</c> and <c>LocalSystem</c> in full; nothing for the rest. Existing content is removed.
    /// Returns the folder's path.
    /// </summary>
    /// <exception cref="UnauthorizedAccessException">If an acceptable ACL cannot be imposed on the folder.</exception>
    public static string Preparar(string? ruta = null)
    {
        // A null argument falls back to RutaPredeterminada, so callers normally pass nothing.
        ruta ??= RutaPredeterminada;
        var di = new DirectoryInfo(ruta);

        // A reparse point or a folder with an untrusted owner is destroyed and started over.
        if (di.Exists && (di.Attributes.HasFlag(FileAttributes.ReparsePoint) || !Propietario(di)))
        {
            // The reparse test is repeated to choose how to delete. A non-recursive Delete removes
            // only the link entry, while real folders with another owner are deleted recursively
            // together with their contents.
            if (di.Attributes.HasFlag(FileAttributes.ReparsePoint))
                di.Delete();                                                // Do not follow the junction: delete only the entry
            else
                di.Delete(recursive: true);
            // A fresh DirectoryInfo drops the state cached for the deleted entry, so the Exists
            // check below sees the folder as gone and the Create branch runs.
            di = new DirectoryInfo(ruta);
        }

        var seg = new DirectorySecurity();
        // Protection with preserveInheritance false drops every rule inherited from the parent, so
        // only the two rules added next apply.
        seg.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);   // PROTECTED: no ACL inheritance
        // Each rule inherits to subfolders and files, so content written later gets the same two
        // full-control entries.
        foreach (var sid in new[] { SidSistema, SidAdministradores })
        {
            seg.AddAccessRule(new FileSystemAccessRule(
                sid,
                FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
        }

        // Create applies the descriptor as the folder is made, so it never exists with an
        // inherited ACL. An existing folder has its DACL replaced, not merged.
        if (!di.Exists)
            di.Create(seg);
        else
            di.SetAccessControl(seg);                                       // New explicit DACL (not merge)

        // Verify that the resulting security descriptor is what we want.
        di.Refresh();
        // Reading back after Refresh checks what was actually stored rather than the object built
        // above. Any other allowed account makes this fail before a single file is touched.
        if (!Privada(di))
            throw new UnauthorizedAccessException(
                $"No se pudo dejar '{ruta}' como carpeta de actualización protegida (no es reparse point y su ACL debe ser explícita/protegida).");

        // Start from an empty folder.
        foreach (var f in di.GetFiles())
            try { f.Delete(); } catch { /* in use: ignored */ }
        // Cleanup runs only after the ACL check passes. Files or folders that cannot be deleted
        // are skipped silently, so the folder may not end up empty.
        foreach (var d in di.GetDirectories())
            try { d.Delete(recursive: true); } catch { }

        return ruta;
    }

    /// <summary>
    /// Name of the installer file: "Setup v&lt;version&gt;" followed by 16 random lowercase hexadecimal characters.
    /// </summary>
    public static string NombreInstalador(Version version)
    {
        // Eight random bytes give 16 lowercase hex characters. For version 2.1.0 the name is
        // "Setup v2.1.0-" followed by those characters and ".exe".
        return $"Setup v{version}-{Convert.ToHexString(RandomNumberGenerator.GetBytes(8)).ToLowerInvariant()}.exe";
    }

    // ── SIDs --------------------------------------------------------------

    private static readonly SecurityIdentifier SidSistema = new(WellKnownSidType.LocalSystemSid, null);
    private static readonly SecurityIdentifier SidAdministradores = new(WellKnownSidType.BuiltinAdministratorsSid, null);

    /// <summary>
    /// Only ownership, not the DACL, decides whether an existing folder may be kept before its ACL
    /// is rewritten.
    /// </summary>
    private static bool Propietario(DirectoryInfo di)
    {
        var id = di.GetAccessControl(AccessControlSections.Owner)
            .GetOwner(typeof(SecurityIdentifier));

        return id == SidSistema || id == SidAdministradores;
    }

    /// <summary>
    /// True if <paramref name="di"/> has a protected ACL (not inherited from its parent) and its only
    /// allow rules are for <c>SYSTEM</c> and/or <c>Administrators</c>.
    /// </summary>
    public static bool Privada(DirectoryInfo di)
    {
        var seg = di.GetAccessControl(AccessControlSections.Access);
        // An unprotected DACL can still pick up entries from the parent, so it fails at once
        // whatever its rules are.
        if (!seg.AreAccessRulesProtected) return false;

        // Both explicit and inherited rules are read, translated to SIDs so they can be compared
        // with the two fields.
        foreach (FileSystemAccessRule regla in seg.GetAccessRules(true, true, typeof(SecurityIdentifier)))
        {
            // Deny rules never make the check fail; only allow entries for other accounts do.
            if (regla.AccessControlType != AccessControlType.Allow)
                continue;

            var sid = (SecurityIdentifier)regla.IdentityReference;
            if (sid != SidSistema && sid != SidAdministradores)
                return false;
        }
        // A DACL with no allow rules at all also passes.
        return true;
    }
}
