/*
 * Works out which accounts may write to the Logs folder, then replaces that folder's ACL.
 * CuentasSql starts from the optional service account. When EsSqlLocal finds that the data source
 * points at this machine, it adds one account derived from the instance name. CrearProtegida skips
 * empty paths and non-Windows hosts. ProtectAclImpl then resolves the names to SIDs and writes a
 * protected DACL: full control for SYSTEM, Administrators and the current user, and a narrower set
 * of rights for each resolved account.
 */
using System.Security.AccessControl;
using System.Security.Principal;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Applies an explicit, protected ACL (no inheritance from its parent) to the <c>Logs</c> folder, with full control for
/// <c>SYSTEM</c>, <c>Administrators</c> and the current user, and read/write access for the configured accounts.
/// </summary>
public static class CarpetaProtegida
{
    /// <summary>
    /// Builds the list of account names granted access to the protected <c>Logs</c> folder: the service account, if any,
    /// and, when the data source points to a SQL Server on this machine, an account derived from its instance name.
    /// </summary>
    /// <param name="dataSource">The configured data source.</param>
    /// <param name="cuentaServicio">Account used to run the service process; null/empty if not configured.</param>
    public static List<string> CuentasSql(string dataSource, string? cuentaServicio = null)
    {
        // List order is kept: the service account comes first, then the instance account.
        var cuentas = new List<string>();

        // The account that runs the process always accesses the Logs folder.
        if (!string.IsNullOrWhiteSpace(cuentaServicio))
            cuentas.Add(cuentaServicio.Trim());

        // Only a local SQL Server adds an account for its instance.
        if (!EsSqlLocal(dataSource))
            return cuentas;

        // Strip the port suffix and take the instance name after the backslash.
        var origen = (dataSource ?? "").Trim();
        // The port suffix is cut first, so ".\SQLEXPRESS,1433" becomes ".\SQLEXPRESS" and the
        // instance read after the backslash is "SQLEXPRESS".
        var coma = origen.IndexOf(',');
        if (coma >= 0) origen = origen[..coma];
        var barra = origen.IndexOf('\\');
        // With no backslash, as in "localhost", the instance is empty. A "tcp:" prefix is not
        // stripped here, but it sits before the backslash and so never reaches the instance name.
        var instancia = barra >= 0 ? origen[(barra + 1)..].Trim() : "";

        // An empty instance, or one spelled "(localdb)", maps to the SYSTEM account. Any other
        // name is upper-cased into a fixed label pattern, so "sqlexpress" and "SQLEXPRESS" produce
        // the same entry.
        var etiquetaAgente = instancia.Length == 0 || instancia.Equals("(localdb)", StringComparison.OrdinalIgnoreCase)
            ? "NT AUTHORITY\\SYSTEM"
            : $"$$OlbEvaMgr${instancia.ToUpperInvariant()}$Sql";
        cuentas.Add(etiquetaAgente);
        // Duplicates are removed ignoring case and keeping the first occurrence, so a service
        // account equal to the derived one appears once.
        return cuentas.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
    }

    /// <summary>True if the data source names a SQL Server reached on this machine.</summary>
    private static bool EsSqlLocal(string? dataSource)
    {
        var origen = (dataSource ?? "").Trim();
        if (origen.Length == 0)
            return false;

        // A "tcp:" protocol prefix is removed before the host is read.
        if (origen.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase))
            origen = origen[4..];
        // Named-pipe prefixes and UNC-style paths are treated as not local.
        if (origen.StartsWith("np:", StringComparison.OrdinalIgnoreCase) || origen.StartsWith(@"\\"))
            return false;

        var coma = origen.IndexOf(',');
        if (coma >= 0) origen = origen[..coma];
        var barra = origen.IndexOf('\\');
        var servidor = (barra >= 0 ? origen[..barra] : origen).Trim();

        // Only loopback aliases, the IPv6 loopback with or without brackets, and this machine's
        // own name count as local. Any other host, including this machine's network IP address,
        // does not.
        return string.Equals(servidor, ".", StringComparison.OrdinalIgnoreCase)
            || string.Equals(servidor, "(local)", StringComparison.OrdinalIgnoreCase)
            || string.Equals(servidor, "localhost", StringComparison.OrdinalIgnoreCase)
            || servidor.Equals("127.0.0.1", StringComparison.OrdinalIgnoreCase)
            || string.Equals(servidor, "::1", StringComparison.OrdinalIgnoreCase)
            || string.Equals(servidor, "[::1]", StringComparison.OrdinalIgnoreCase)
            || servidor.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Replaces the ACL of the protected Logs folder (not to be confused with the update staging folder, see
    /// <see cref="CarpetaActualizacion.Preparar"/>).
    /// <list type="bullet">
    ///   <item>DACL → <c>PROTECTED</c> with allow rules inherited by subfolders and files
    ///   (<c>ContainerInherit</c>+<c>ObjectInherit</c>): <c>SYSTEM</c>, <c>BUILTIN\Administrators</c> and the current
    ///   user with <c>FullControl</c>.</item>
    ///   <item>The accounts in <paramref name="cuentasSql"/> with read, write, traverse and delete rights.</item>
    /// </list>
    /// Returns a status line about how the ACL was set, for the summary.
    /// </summary>
    public static string CrearProtegida(string ruta, IEnumerable<string> cuentasSql)
    {
        if (string.IsNullOrWhiteSpace(ruta))
            return "Logs ACL: no se hace nada (ruta vacía)";
        var di = new DirectoryInfo(ruta);
        // This guard lets the public method be called on any platform, while ProtectAclImpl
        // carries the Windows-only attribute.
        if (!OperatingSystem.IsWindows() || !di.Exists)
            return "Logs ACL: no se hace nada: la carpeta protegida (scope Logs) no existe (el instalador no la ha creado aún o falló).";

        return ProtectAclImpl(di, cuentasSql);
    }

    internal static string ProtegerAcl(DirectoryInfo di, IEnumerable<string> cuentasSql) => ProtectAclImpl(di, cuentasSql);

    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    internal static string ProtectAclImpl(DirectoryInfo di, IEnumerable<string> cuentasSql)
    {
        var sids = new List<SecurityIdentifier>();
        foreach (var c in cuentasSql)
        {
            // Names that do not resolve to a SID are dropped silently.
            try { sids.Add((SecurityIdentifier)new NTAccount(c).Translate(typeof(SecurityIdentifier))); }
            catch { /* unknown account: we skip it */ }
        }

        // When no name resolves, the folder is left untouched, and SYSTEM, Administrators and the
        // current user do not get their rules either.
        if (sids.Count == 0)
            return "Logs ACL: no se hace nada: ninguna identidad reconocible.";

        // The configured accounts receive the rights in escritura below, which lack
        // ChangePermissions and TakeOwnership. Unlike the three full-control holders, they cannot
        // alter this ACL.
        var seg = new DirectorySecurity();
        // Because this is a new protected descriptor that keeps no inheritance, the write below
        // drops every earlier rule, inherited or explicit.
        seg.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);   // PROTECTED

        // Read, write, traverse and delete rights for the configured accounts.
        const int escritura = (int)(FileSystemRights.WriteData | FileSystemRights.AppendData | FileSystemRights.ReadData |
            FileSystemRights.ReadExtendedAttributes | FileSystemRights.ReadAttributes | FileSystemRights.Traverse |
            FileSystemRights.ExecuteFile | FileSystemRights.DeleteSubdirectoriesAndFiles | FileSystemRights.ReadPermissions |
            FileSystemRights.Synchronize);

        // SYSTEM + Administrators + current user with FULLCONTROL.
        Allow(new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null), FileSystemRights.FullControl);
        Allow(new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null), FileSystemRights.FullControl);
        // The current user's token is disposed right after its SID is read. If it has no user SID,
        // only SYSTEM and Administrators get full control.
        using (var actual = WindowsIdentity.GetCurrent())
        {
            if (actual.User != null)
                Allow(actual.User, FileSystemRights.FullControl);
        }

        // cuentasSql: read, write, traverse and delete.
        foreach (var sid in sids) Allow(sid, (FileSystemRights)escritura);

        // The whole DACL is written at once, only after all rules have been collected.
        di.SetAccessControl(seg);

        // The count covers only the accounts that resolved, not every name that was passed in.
        return $"Logs ACL: `PROTECTED` (SYSTEM + Administrators), {sids.Count} identidad(es) en `PROTEGIDO`.";

        // The local function closes over seg, so every call adds to the same descriptor; each rule
        // inherits to subfolders and files.
        void Allow(SecurityIdentifier sid, FileSystemRights r) =>
            seg.AddAccessRule(new FileSystemAccessRule(
                sid,
                r,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
    }
}
