/*
 * Logs into a supplier web portal with Playwright in a visible Chromium window, opens the
 * goods-receipt section, searches for one order reference and turns the rows of the results table
 * into ProductoValroVan items. A single page is driven through login, notice dismissal,
 * navigation, search and scraping, and each step relies on the page state left by the one before
 * it, so the steps cannot be reordered.
 */
using Microsoft.Playwright;

namespace EnlaceComercialPro.Services
{
    public class ProductoValroVan
    {
        public string Codigo { get; set; } = string.Empty;
        public string Descripcion { get; set; } = string.Empty;
        public decimal Cantidad { get; set; }
        /// <summary>
        /// The scraper always sets this to 0 because no price column is read from the table.
        /// </summary>
        public decimal Precio { get; set; }
    }

    /// <summary>
    /// A failed login or a missing navigation or search element throws. Other swallowed step
    /// failures show up as an empty product list.
    /// </summary>
    public class ValroVanScraperService : IValroVanScraperService
    {
        public async Task<List<ProductoValroVan>> ExtraerOrdenAsync(string rfc, string password, string ordenId)
        {
            using var playwright = await Playwright.CreateAsync();
            // MODO VISIBLE PARA DEBUGGING (Headless: false)
            await using var browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions { Headless = false });
            var context = await browser.NewContextAsync();
            var page = await context.NewPageAsync();

            // 🔐 PASO 1: Login
            await page.GotoAsync("https://proveedores.valrovan.com/proveedores/index.php");
            // The comma-separated selector accepts either the name or the id form of the field.
            await page.FillAsync("input[name='rfc'], input[id='rfc']", rfc);
            await page.FillAsync("input[name='pass'], input[id='pass']", password);
            await page.ClickAsync("button[type='submit'], input[type='submit'], button.btn-primary, button:has-text('Ingresar')");
            await page.WaitForLoadStateAsync(LoadState.NetworkIdle);

            // 🧹 LIMPIEZA INICIAL DE MODALES
            try
            {
                // First takes the first match among the close-button alternatives. If none becomes
                // visible within 5 s, the timeout is swallowed and the flow continues.
                var btnAviso = page.Locator("#cerrarModalPrimero, button.close:visible, div.modal-header button:visible").First;
                await btnAviso.WaitForAsync(new LocatorWaitForOptions { State = WaitForSelectorState.Visible, Timeout = 5000 });
                await btnAviso.ClickAsync();
                // This short pause lets the modal finish closing so it does not intercept the next
                // click.
                await page.WaitForTimeoutAsync(500);
            }
            catch { }

            // 🚀 PASO 2: Ir a Entrada de Mercancía
            try
            {
                // If this navigation fails, the error is passed on to the caller.
                var btnAviso = page.Locator("#emClick, a:has-text('Entrada de Mercancía')").First;
                await btnAviso.WaitForAsync(new LocatorWaitForOptions { State = WaitForSelectorState.Visible, Timeout = 5000 });
                await btnAviso.ClickAsync();
                await page.WaitForLoadStateAsync(LoadState.NetworkIdle);
            }
            catch { throw; }

            // 🔍 PASO 3: Ingresar la Orden e introducir la Fecha
            try
            {
                // This is the order reference input, not a button. The wait allows up to 10 s for
                // the section to render after navigation.
                var btnAviso = page.Locator("#referenciaEM");
                await btnAviso.WaitForAsync(new LocatorWaitForOptions { State = WaitForSelectorState.Visible, Timeout = 10000 });
                await btnAviso.FillAsync(ordenId);

                // Establecer una fecha de inicio antigua asegura que la página no trunque la búsqueda
                try { await page.Locator("#dateStartEM").FillAsync("2020-01-01"); } catch { }

                await page.WaitForTimeoutAsync(500);

                var btnBuscar = page.Locator("#consultarEM").First;
                await btnBuscar.WaitForAsync(new LocatorWaitForOptions { State = WaitForSelectorState.Visible, Timeout = 5000 });
                await btnBuscar.ClickAsync();

                // A fixed 3 s pause stands in for waiting on the search response. The selector
                // wait in step 4 gives the table further time to fill.
                await page.WaitForTimeoutAsync(3000); // Esperar la respuesta del servidor
            }
            catch { throw; }

            var productos = new List<ProductoValroVan>();

            // 🎯 PASO 4: Raspado de la Tabla
            try
            {
                // This waits for a row that has at least five cells. On timeout, the scrape still
                // runs and usually returns an empty list.
                await page.WaitForSelectorAsync("table tbody tr td:nth-child(5)", new PageWaitForSelectorOptions { Timeout = 10000 });
            }
            catch { }

            // Direccionar a ver todos los productos ("Mostrar Todos")
            try
            {
                // Several candidate page-size values are offered. If the dropdown is missing or
                // the selection fails, only the rows currently shown are read.
                await page.Locator("label:has-text('Mostrar') select, select[name*='length']").First.SelectOptionAsync(new[] { "-1", "100", "Todos", "All" });
                await page.WaitForTimeoutAsync(2000);
            }
            catch { }

            var filas = await page.Locator("table tbody tr").AllAsync();
            foreach (var fila in filas)
            {
                var celdas = await fila.Locator("td").AllInnerTextsAsync();
                // Rows with fewer than 11 cells are skipped. Cells 4, 5 and 10 hold the code, the
                // description and the quantity.
                if (celdas.Count >= 11)
                {
                    string codigo = celdas[4].Trim();
                    string descripcion = celdas[5].Trim();
                    decimal cantidad;

                    // Thousands commas are stripped before parsing, so "1,250" becomes 1250. The
                    // remaining checks drop zero quantities, rows without a code, the TOTAL row,
                    // and the table's loading or no-data placeholder rows.
                    if (decimal.TryParse(celdas[10].Trim().Replace(",", ""), out cantidad) &&
                        cantidad > 0 &&
                        !string.IsNullOrEmpty(codigo) &&
                        descripcion.ToUpper() != "TOTAL" &&
                        !codigo.Contains("Cargando") &&
                        !codigo.Contains("Ningún dato"))
                    {
                        productos.Add(new ProductoValroVan
                        {
                            Codigo = codigo,
                            Descripcion = descripcion,
                            Cantidad = cantidad,
                            Precio = 0
                        });
                    }
                }
            }

            return productos;
        }
    }
}
