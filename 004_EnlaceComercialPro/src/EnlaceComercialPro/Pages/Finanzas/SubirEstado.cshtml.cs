/*
 * Imports a bank statement from an uploaded .xlsx into ECP_EstadosCuenta. The post handler first
 * rejects a missing, empty or non-.xlsx file. It then reads typed rows with MiniExcel from cell
 * A9, keeps rows dated after the cutoff in the filter, and sums charges and credits. Each kept row
 * is trimmed to the column sizes and inserted through Dapper, with an existence check that skips
 * rows already stored. The outcome is reported through EsExito and Mensaje, and the same page is
 * rendered again to show the rows that were read.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Http;
using Dapper;
using MiniExcelLibs;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using EnlaceComercialPro.Models;

namespace EnlaceComercialPro.Pages.Finanzas
{
    public class SubirEstadoModel : PageModel
    {
        private readonly IDbConnection _dbConnection;

        public SubirEstadoModel(IDbConnection dbConnection)
        {
            _dbConnection = dbConnection;
        }

        /// <summary>
        /// Bound only on POST, from the multipart form field, because SupportsGet is not set.
        /// </summary>
        [BindProperty]
        public IFormFile? ArchivoExcel { get; set; }
        
        /// <summary>
        /// Reset to false at the start of each post, so only a completed insert leaves it true.
        /// </summary>
        public bool EsExito { get; set; } = false;
        public string Mensaje { get; set; } = string.Empty;

        // Lista para mostrar los datos extraídos en pantalla
        public List<EstadoCuentaFila> FilasLeidas { get; set; } = new();

        // Totales calculados para cruce con mayor
        public decimal TotalCargos { get; set; }
        public decimal TotalAbonos { get; set; }

        public void OnGet()
        {
        }

        /// <summary>
        /// The file checks run before the try block, so only reading and database errors reach the
        /// catch; every path returns the same page.
        /// </summary>
        public async Task<IActionResult> OnPostAsync()
        {
            EsExito = false;

            if (ArchivoExcel == null || ArchivoExcel.Length == 0)
            {
                Mensaje = "Por favor, selecciona un archivo Excel válido.";
                return Page();
            }

            // The extension is lower-cased, so ".XLSX" is accepted, while a missing file name
            // yields "" and is rejected.
            var extension = Path.GetExtension(ArchivoExcel.FileName ?? "").ToLower();
            if (extension != ".xlsx")
            {
                Mensaje = "Formato incorrecto. El archivo debe tener extensión .xlsx.";
                return Page();
            }

            try
            {
                // The upload stream is disposed when this block ends, after all rows have been
                // read into lists.
                using (var stream = ArchivoExcel.OpenReadStream())
                {
                    // Configurar cultura para evitar problemas de parseo de decimales
                    var cultura = new CultureInfo("es-MX");
                    // Setting the thread culture to es-MX makes MiniExcel parse dates and numbers
                    // with Mexican formatting. Because hasHeader is true, the header row beginning
                    // at A9 supplies the names that map columns to EstadoCuentaFila properties.
                    Thread.CurrentThread.CurrentCulture = cultura;
                    Thread.CurrentThread.CurrentUICulture = cultura;

                    // Importar de forma tipada usando MiniExcel
                    // Los encabezados están en la fila 9, por lo que saltamos las primeras 8 filas
                    var rows = stream.Query<EstadoCuentaFila>(startCell: "A9", hasHeader: true).ToList();
                    
                    // Filtrar filas que no sean basura (sin fecha válida o vacías)
                    FilasLeidas = rows.Where(r => r.Fecha > new DateTime(2020, 1, 1)).ToList();

                    // Calcular totales de cargos y abonos del archivo
                    TotalCargos = FilasLeidas.Sum(r => r.Cargos ?? 0);
                    // Both totals cover every kept row, counting a null amount as 0, whether or
                    // not the insert later skips that row as already present.
                    TotalAbonos = FilasLeidas.Sum(r => r.Abonos ?? 0);

                    // If no rows pass the date filter, the database is not touched and EsExito
                    // stays false.
                    if (FilasLeidas.Any())
                    {
                        // A null string becomes "" and a longer one is cut to the column size, so
                        // a 250-character Referencia keeps its first 200 characters. Null amounts
                        // become 0 rather than NULL, which lets the equality tests in the
                        // existence check match them.
                        var datosAInsertar = FilasLeidas.Select(r => new
                        {
                            Fecha = r.Fecha,
                            // Truncar textos largos a los límites exactos de columna de la BD (VARCHAR 200 y VARCHAR 500)
                            Referencia = (r.Referencia ?? "").Length > 200 ? r.Referencia!.Substring(0, 200) : (r.Referencia ?? ""),
                            RefExterna = (r.RefExterna ?? "").Length > 200 ? r.RefExterna!.Substring(0, 200) : (r.RefExterna ?? ""),
                            ReferenciaLeyenda = (r.ReferenciaLeyenda ?? "").Length > 500 ? r.ReferenciaLeyenda!.Substring(0, 500) : (r.ReferenciaLeyenda ?? ""),
                            RefNumerica = (r.RefNumerica ?? "").Length > 200 ? r.RefNumerica!.Substring(0, 200) : (r.RefNumerica ?? ""),
                            Concepto = (r.Concepto ?? "").Length > 500 ? r.Concepto!.Substring(0, 500) : (r.Concepto ?? ""),
                            Cargos = r.Cargos ?? 0,
                            Abonos = r.Abonos ?? 0,
                            Saldo = r.Saldo ?? 0,
                            Ordenante = (r.Ordenante ?? "").Length > 500 ? r.Ordenante!.Substring(0, 500) : (r.Ordenante ?? ""),
                            ClaveRastreo = (r.ClaveRastreo ?? "").Length > 200 ? r.ClaveRastreo!.Substring(0, 200) : (r.ClaveRastreo ?? ""),
                            // Se añade el usuario que realiza la carga (si está logueado) para trazabilidad
                            UsuarioCarga = User.Identity?.Name ?? "Sistema"
                        }).ToList();

                        // Usar un SQL idempotente que evita duplicados exactos comparando campos clave
                        var sql = @"
                        IF NOT EXISTS (SELECT 1 FROM ECP_EstadosCuenta 
                                       WHERE Fecha = @Fecha 
                                         AND Referencia = @Referencia 
                                         AND Concepto = @Concepto 
                                         AND Cargos = @Cargos 
                                         AND Abonos = @Abonos 
                                         AND Saldo = @Saldo)
                        BEGIN
                            INSERT INTO ECP_EstadosCuenta (
                                Fecha, Referencia, RefExterna, ReferenciaLeyenda, RefNumerica, 
                                Concepto, Cargos, Abonos, Saldo, Ordenante, ClaveRastreo, UsuarioCarga
                            )
                            VALUES (
                                @Fecha, @Referencia, @RefExterna, @ReferenciaLeyenda, @RefNumerica, 
                                @Concepto, @Cargos, @Abonos, @Saldo, @Ordenante, @ClaveRastreo, @UsuarioCarga
                            )
                        END";

                        // Dapper runs the statement once for each element of the list. A row is
                        // skipped when one with the same Fecha, Referencia, Concepto, Cargos,
                        // Abonos and Saldo already exists, so uploading the same file twice adds
                        // nothing. The calls are not wrapped in a transaction here, so rows
                        // inserted before an error remain stored.
                        await _dbConnection.ExecuteAsync(sql, datosAInsertar);

                        EsExito = true;
                        Mensaje = $"¡Éxito! Se guardaron {FilasLeidas.Count} movimientos con todos sus detalles.";
                    }
                    else
                    {
                        Mensaje = "No se encontraron movimientos válidos en el archivo.";
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from reading or inserting ends up here and its message is shown to
                // the user; FilasLeidas and the totals keep whatever had already been computed.
                EsExito = false;
                Mensaje = "Error al procesar el archivo: " + ex.Message;
            }

            // Returning the page rather than redirecting keeps FilasLeidas and the totals
            // available to the view.
            return Page();
        }
    }
}
