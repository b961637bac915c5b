/*
 * Piece of nsg while nsg.3.cs is out of the build: diar carries only its arms that need nothing
 * outside the build (copied from nsg.3.cs). Delete this file when nsg.3.cs comes in.
 */
internal static partial class nsg
{
    internal static string diar(int a)
        => a switch
        {
            2 => System.Environment.NewLine,
            3 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.PersistentJson,
            4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.CarpetaRespaldos,
            5 => System.IO.Path.GetTempPath(),
            6 => System.Environment.UserName,
            7 => System.Net.Dns.GetHostName(),
            8 => EnlaceComercialPro.Modulos.Plataforma.Servicios.LicenciaEstadoServicio.VersionInstalada,
            9 => EnlaceComercialPro.Services.LogoAssetService.CarpetaLogos,
            10 => System.AppContext.BaseDirectory,
            11 => EnlaceComercialPro.Services.PlaywrightSupport.CarpetaDependencias,
            12 => EnlaceComercialPro.Services.PlaywrightSupport.BaseDir,
            13 => EnlaceComercialPro.Services.PlaywrightSupport.CarpetaDriver,
            14 => EnlaceComercialPro.Services.RutasDocumentos.RutaPredeterminada,
            16 => System.Environment.UserDomainName,
            17 => System.Environment.SystemDirectory,
            18 => System.IO.Directory.GetCurrentDirectory(),
            20 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ActualizacionesEstado.VersionDelPortal(),
            21 => System.Environment.ProcessPath,
            22 => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaActualizacion.RutaPredeterminada,
            23 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.CarpetaConfig,
            25 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.NuevoTokenRestablecer(),
            28 => EnlaceComercialPro.Services.Movil.MovilAuthDefaults.NuevoToken(),
            _ => System.Environment.MachineName,
        };
}
