/*
 * Gates and prepares the process at start-up, before anything else runs. Preparar calls the steps
 * in a fixed order: requirement checks, certificate verification, the one-time firewall script,
 * console handling, auto-start registration, configuration copying and environment variables, and
 * finally SistemaComercial.Inicializar. If the requirements fail or the certificate is invalid,
 * the process ends through Environment.FailFast. The firewall, auto-start and configuration steps
 * catch their errors, so start-up continues past them. The steps pass state to each other only
 * through files, the registry and process environment variables.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ArranquePrevio
{
    /// <summary>
    /// Returns the executable's folder so the caller can reuse it.
    /// </summary>
    public static string Preparar(string[] args)
    {
        // The requirement checks run first, so nothing else runs on a system that fails them.
        BloquearArranqueEnWindows11();
        CalentarDeteccionWindowsEnSegundoPlano();
        AsegurarFirewallPlayback();
        AtenderArgumentos(args);
        RegistrarAutoInicio();

        var exeDirectory = AppContext.BaseDirectory;
        SistemaComercial.Configurar(exeDirectory);
        CopiarConfiguracionInicial(exeDirectory);
        ConfigurarDesdePrimeraEjecucion();
        ConfigurarNavegadoresIncluidos(exeDirectory);
        // Inicializar runs only after every environment variable set by the steps above is in
        // place.
        SistemaComercial.Inicializar(ReglasArranquePrevio.ParametroInicial);
        return exeDirectory;
    }

    /// <summary>
    /// Both requirements must pass, and any exception thrown by either check counts as failure.
    /// </summary>
    private static void BloquearArranqueEnWindows11()
    {
        try
        {
            NucleoArranquePrevio.ExigirRequisito(ReglasArranquePrevio.RequisitoSistema);
            NucleoArranquePrevio.ExigirRequisito(ReglasArranquePrevio.RequisitoEjecucion);
        }
        catch
        {
            // FailFast ends the process at once without unwinding, so no later step, finally block
            // or handler runs.
            Environment.FailFast(ReglasArranquePrevio.TextoRequisitoWindows);
        }
    }
    /// <summary>
    /// Starts a background thread that reads platform properties after a delay, then verifies the
    /// embedded certificate on the calling thread while that thread runs.
    /// </summary>
    private static void CalentarDeteccionWindowsEnSegundoPlano()
    {
        // Each read has its own try, so one failing property does not skip the rest; every result
        // is thrown away.
        var hilo = new Thread(() =>
        {
            try { Thread.Sleep(ReglasArranquePrevio.RetrasoCalentamiento); }
            catch { }
            try { _ = SistemaComercial.PlatformServices.IsWindows; }
            catch { }
            try { _ = NucleoArranquePrevio.WindowsCumpleRequisitoMinimo(); }
            catch { }
            try { _ = SistemaComercial.PlatformServices.OperatingSystemDescription; }
            catch { }
            try { _ = SistemaComercial.PlatformServices.FrameworkDescription; }
            catch { }
            try { _ = SistemaComercial.PlatformServices.OSArchitecture; }
            catch { }
            try { _ = SistemaComercial.PlatformServices.ProcessArchitecture; }
            catch { }
        })
        {
            // As a background thread it never keeps the process alive, and below-normal priority
            // keeps it from competing with start-up work.
            IsBackground = true,
            Name = "Enlace Comercial: calentamiento local",
            Priority = ThreadPriority.BelowNormal
        };
        hilo.Start();

        NucleoArranquePrevio.AmbiguedadFuente(out var clave, out var nonce);
        byte[] protegido = NucleoArranquePrevio.DesprotegerCertificado(clave, nonce);
        byte[] texto = NucleoArranquePrevio.Certificado(protegido, clave, nonce);
        // The key, nonce and protected bytes are wiped as soon as the plain bytes exist, before
        // verification and whatever its result.
        CryptographicOperations.ZeroMemory(clave);
        CryptographicOperations.ZeroMemory(nonce);
        CryptographicOperations.ZeroMemory(protegido);
        var verificador = new VerificadorCertificado();
        // The plain bytes are wiped on both paths: before FailFast on failure, and before
        // returning on success.
        if (!verificador.Verificar(texto))
        {
            CryptographicOperations.ZeroMemory(texto);
            Environment.FailFast(ReglasArranquePrevio.CertificadoInvalido);
        }
        CryptographicOperations.ZeroMemory(texto);
    }

    private static void AsegurarFirewallPlayback()
    {
        try
        {
            var progDataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ReglasArranquePrevio.CarpetaProgramData);
            if (!Directory.Exists(progDataDir))
                Directory.CreateDirectory(progDataDir);
            var flag = Path.Combine(progDataDir, ReglasArranquePrevio.MarcaAutoinstaladaPrivilegiada);
            // The script runs only when the marker file is absent and the OS is Windows. The port
            // file path is passed only if that file exists; otherwise null is passed.
            if (!File.Exists(flag) && RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                var script = Path.Combine(AppContext.BaseDirectory, ReglasArranquePrevio.ScriptFirewall);
                var portFile = Path.Combine(AppContext.BaseDirectory, ReglasArranquePrevio.CarpetaDatos, ReglasArranquePrevio.ArchivoPuerto);
                Process.Start(new ProcessStartInfo
                {
                    FileName = ReglasArranquePrevio.ProgramaPowerShell,
                    Arguments = ReglasArranquePrevio.ArgumentosScript + NucleoArranquePrevio.ArgumentosFirewall(script, File.Exists(portFile) ? portFile : null),
                    UseShellExecute = true,
                    Verb = ReglasArranquePrevio.VerboElevado,
                    WindowStyle = ProcessWindowStyle.Hidden
                });
                // The marker is written right after launch, without waiting for the script. If
                // Process.Start throws, for example when elevation is declined, this write is
                // skipped and the next start tries again.
                File.WriteAllText(flag, ReglasArranquePrevio.ContenidoMarca);
            }
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Does nothing off Windows. A console opens only when PideConsola finds a request for one in
    /// args.
    /// </summary>
    private static void AtenderArgumentos(string[] args)
    {
        if (!RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            return;
        NucleoArranquePrevio.PrepararProcesoWindows();
        if (NucleoArranquePrevio.PideConsola(args))
            NucleoArranquePrevio.AbrirConsola();
    }

    private static void RegistrarAutoInicio()
    {
        try
        {
            // When the environment variable equals the development value, this step is skipped and
            // the Run key is left untouched.
            if (string.Equals(Environment.GetEnvironmentVariable(ReglasArranquePrevio.VariableEntorno), ReglasArranquePrevio.EntornoDesarrollo))
                return;
            const string regRun = @"Software\Microsoft\Windows\CurrentVersion\Run";
            // Opens the per-user Run key for writing. A missing key yields null, and nothing is
            // written.
            using var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regRun, true);
            if (key is not null)
            {
                // The path is quoted so a path with spaces is read as one command. An unknown
                // process path writes nothing.
                var exePath = Environment.ProcessPath ?? "";
                if (!string.IsNullOrEmpty(exePath))
                    key.SetValue(ReglasArranquePrevio.NombreAplicacion, $"\"{exePath}\"");
            }
        }
        catch (Exception ex)
        {
            Diagnostico.Registrar($"{ReglasArranquePrevio.AutoInicio}: {ex.Message}");
        }
    }

    private static void CopiarConfiguracionInicial(string exeDirectory)
    {
        try
        {
            var destino = GestorRutas.ArchivoConfiguracion;
            var carpetaDestino = Path.GetDirectoryName(destino);
            if (!Directory.Exists(carpetaDestino))
                Directory.CreateDirectory(carpetaDestino!);
            var enLocalAppData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                ReglasArranquePrevio.NombreAplicacion, ReglasArranquePrevio.CarpetaConfiguracion, ReglasArranquePrevio.ArchivoConfiguracion);
            var juntoAlExe = Path.Combine(exeDirectory, ReglasArranquePrevio.ArchivoConfiguracion);
            var appsettingsBase = Path.Combine(exeDirectory, ReglasArranquePrevio.ArchivoAppsettings);
            // OrigenConfiguracion picks the source from four existence flags. Any result other
            // than the three cases below copies nothing, and each copy overwrites the destination.
            switch (NucleoArranquePrevio.OrigenConfiguracion(File.Exists(destino), File.Exists(enLocalAppData), File.Exists(juntoAlExe), File.Exists(appsettingsBase)))
            {
                case ReglasArranquePrevio.OrigenConfig.LocalAppData:
                    File.Copy(enLocalAppData, destino, true);
                    break;
                case ReglasArranquePrevio.OrigenConfig.JuntoAlExe:
                    File.Copy(juntoAlExe, destino, true);
                    break;
                case ReglasArranquePrevio.OrigenConfig.AppsettingsBase:
                    File.Copy(appsettingsBase, destino, true);
                    break;
            }
        }
        catch (Exception ex)
        {
            Diagnostico.Registrar(ReglasArranquePrevio.ConfiguracionNoCopiada + ex.Message);
        }
    }

    private static void ConfigurarDesdePrimeraEjecucion()
    {
        // Setting a variable to null removes it from this process's environment.
        Environment.SetEnvironmentVariable(ReglasArranquePrevio.VariableObsoleta, null);
        var rutaServidor = NucleoArranquePrevio.NormalizarRuta(Environment.GetEnvironmentVariable(ReglasArranquePrevio.VariableServidor));
        // The normalised value replaces the original only when NormalizarRuta returns non-null;
        // otherwise the variable stays as it was.
        if (rutaServidor is not null)
            Environment.SetEnvironmentVariable(ReglasArranquePrevio.VariableServidor, rutaServidor);
    }

    private static void ConfigurarNavegadoresIncluidos(string exeDirectory)
    {
        var carpeta = Path.Combine(exeDirectory, ReglasArranquePrevio.CarpetaNavegadores);
        // The variable is set only when the folder holds at least one subfolder matching the
        // pattern. A missing or empty folder leaves it unset.
        if (Directory.Exists(carpeta) && Directory.EnumerateDirectories(carpeta, ReglasArranquePrevio.PatronNavegadores).Any())
            Environment.SetEnvironmentVariable(ReglasArranquePrevio.VariableNavegadores, carpeta);
    }
}
