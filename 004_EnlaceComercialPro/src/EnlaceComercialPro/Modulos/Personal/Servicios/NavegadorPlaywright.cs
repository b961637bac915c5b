/*
 * The browser check IcsoeService makes before a portal run, written from its calls: the first call
 * installs Playwright's Chromium (Microsoft.Playwright's own installer); Disponible then tells
 * whether that install succeeded. The outcome is kept for the life of the process.
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    public static class NavegadorPlaywright
    {
        private static readonly object Cerrojo = new();
        private static bool? _instalado;

        public static void AsegurarInstalacion()
        {
            lock (Cerrojo)
            {
                if (_instalado.HasValue) return;
                try { _instalado = Microsoft.Playwright.Program.Main(new[] { "install", "chromium" }) == 0; }
                catch { _instalado = false; }
            }
        }

        public static bool Disponible()
        {
            lock (Cerrojo) return _instalado == true;
        }
    }
}
