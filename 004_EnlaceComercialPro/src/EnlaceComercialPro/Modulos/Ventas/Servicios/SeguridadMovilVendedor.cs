/*
 * The checks and text rules MovilVendedorController calls through Seguridad and MovilApk, written
 * from that caller: who counts as internal is the mobile login's own rule (MovilAuthDefaults), the
 * order rules are the salesperson app's (ReglasMovilVendedor), the APK is the one MovilDist
 * publishes.
 */
using System.Security.Cryptography;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services.Movil;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Ventas
{
    public static class Seguridad
    {
        public static string Nz(string? valor, string siNulo) => valor ?? siNulo;

        public static bool EsInternoDashboard(string? rol) => MovilAuthDefaults.EsInterno(rol ?? "", "");

        public static bool EsInternoDashboard(string? rol, string esInternoPerfil) => MovilAuthDefaults.EsInterno(rol ?? "", esInternoPerfil);

        public static TotalesPedidoMovil ParsearTotalesPedido(string? detalleJson) => ReglasMovilVendedor.Totales(detalleJson);

        public static string NormalizarEstatusPedido(string? estatus) => ReglasMovilVendedor.Estatus(estatus);

        public static string TituloAviso(int idPedido, string estatus) => ReglasMovilVendedor.TituloAviso(idPedido, estatus);

        /// <summary>A text whose length lies within min..max (both included).</summary>
        public static bool EstaDentro(string? valor, int min, int max) => valor != null && valor.Length >= min && valor.Length <= max;
    }

    public static class MovilApk
    {
        public static MovilApkMeta? Resolver(IConfiguration cfg) => MovilDist.Leer(cfg);

        public static string? RutaArchivo(IConfiguration cfg, MovilApkMeta meta) => MovilDist.RutaApk(cfg, meta);

        /// <summary>A one-off download ticket of the kind the APK page (/movil/apk/{ticket}) accepts:
        /// "descargas/" and the given number of random 8-byte groups.</summary>
        public static string TokenDescarga(int partes)
            => "descargas/" + string.Join("-", Enumerable.Range(0, Math.Max(1, partes)).Select(_ => Convert.ToHexString(RandomNumberGenerator.GetBytes(8)).ToLowerInvariant()));
    }

    /// <summary>
    /// Compile-only stand-in for the salesperson app's message table: its texts are not in the
    /// source, so every entry answers "".
    /// </summary>
    public static class Textos
    {
        public static class V
        {
            public static string ClienteNoAsignado => "";
            public static string FiltroPadron => "";
            public static string ErrClientes => "";
            public static string ErrClienteFicha => "";
            public static string ErrProductos => "";
            public static string ErrPedidoCrear => "";
            public static string ErrPedidosLista => "";
            public static string PedidoNoEncontrado => "";
            public static string ErrPedido => "";
            public static string ErrAvisos => "";
            public static string TokenInvalido => "";
            public static string ErrPushToken => "";
            public static string SinApkCorreo => "";
            public static string PlantillaCorreoEnlace => "";
        }

        public static class App
        {
            public static string ApkContentType => "";
            public static string ApkNombreArchivo => "";
        }
    }
}
