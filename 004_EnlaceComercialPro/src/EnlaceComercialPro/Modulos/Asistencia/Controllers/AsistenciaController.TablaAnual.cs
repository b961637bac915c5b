/*
 * Builds one employee's attendance report for a year by splitting the year into blocks from
 * BloquesSemana, computing each block with the employee id as filter and keeping only that
 * employee's row. Day cells from all blocks are appended in order, and the rows are merged into a
 * summary keyed by employee id. One open connection is reused for the table check, the scope
 * check, every block and the employee lookup. The result is either JSON or an xlsx workbook with a
 * summary sheet and a per-day sheet. Any exception is logged and answered with a 500.
 */
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    /// <summary>Tabla de reporte (una fila por día) del empleado en un año.</summary>
    [HttpGet("tabla")]
    public async Task<IActionResult> Tabla(int id, int? anio, string? formato)
    {
        // A missing year or one outside 1900–2100 falls back to the current year, so anio=1850
        // reports the year from Hoy().
        int año = anio is >= 1900 and <= 2100 ? anio!.Value : Hoy().Year;
        var ini = new DateTime(año, 1, 1);
        var fin = new DateTime(año, 12, 31);
        if (fin > Hoy()) fin = Hoy(); // un año en curso no se reporta a futuro
        // This happens only for a future year: with anio=2099, fin is clipped to today, which
        // falls before January 1 of 2099, so the request gets a 400.
        if (fin < ini) return BadRequest(new { mensaje = "No hay días reportables en ese año." });

        try
        {
            using var conn = Db();
            await conn.OpenAsync();
            // The table check runs before the scope check, so an out-of-scope employee is only
            // reported when the table exists.
            if (!await TablaAsync(conn)) return SinTabla();
            if (await FueraDeAlcanceAsync(conn, id)) return NotFound(new { mensaje = "Empleado fuera de tu alcance." });

            var celdas = new List<Celda>();
            var resumenes = new Dictionary<int, ResumenFila>();
            foreach (var (dI, dF) in BloquesSemana(ini, fin))
            {
                // Each block is computed on its own, and a block that yields no row for this
                // employee is skipped. Its days then simply do not appear in the output.
                var s = await CalcularRangoAsync(conn, dI, dF, null, false, null, id);
                var fila = s.Filas.FirstOrDefault(f => f.Id == id);
                if (fila == null) continue;
                celdas.AddRange(fila.Dias);
                // Acumular folds the block's row into resumenes, so the totals add up across every
                // block of the year.
                Acumular(resumenes, [fila]);
            }

            var (nombre, puesto, fIngreso) = await EmpleadoBaseAsync(conn, id);
            if (nombre == null) return NotFound(new { mensaje = "Empleado no encontrado." });
            // If no block produced a row, a blank summary with only Id and Nombre is used, so both
            // output formats still render.
            var res = resumenes.GetValueOrDefault(id) ?? new ResumenFila
            {
                Id = id,
                Nombre = nombre
            };

            if (string.Equals(formato, "excel", StringComparison.OrdinalIgnoreCase))
            {
                // The array is indexed by DayOfWeek, where Sunday is 0.
                var dias = new[] { "Dom", "Lun", "Mar", "Miér", "Jue", "Vie", "Sáb" };
                // Cells whose Clase is "fin" are left out of the spreadsheet but still appear in
                // the JSON.
                var filasXlsx = celdas.Where(c => c.Clase != "fin").Select(c =>
                {
                    var fch = DateTime.Parse(c.Fecha);
                    return new Dictionary<string, object?>
                    {
                        ["Fecha"] = fch.ToString("dd/MM/yyyy"),
                        ["DiaSemana"] = dias[(int)fch.DayOfWeek],
                        ["Codigo"] = c.Codigo,
                        ["Texto"] = c.Texto,
                        ["Entrada"] = c.Entrada,
                        ["Comida"] = c.Comida,
                        ["Regreso"] = c.Regreso,
                        ["Salida"] = c.Salida,
                        ["Horas"] = c.Horas.HasValue ? Math.Round(c.Horas.Value, 2) : null,
                        ["HE"] = Hm(c.HeMin)
                    };
                }).ToList();
                var datos = new List<Dictionary<string, object?>>
                {
                    new() { ["Campo"] = "NombreCompleto", ["Valor"] = nombre },
                    new() { ["Campo"] = "Numero", ["Valor"] = puesto },
                    new() { ["Campo"] = "CentroCostos", ["Valor"] = res.Centro },
                    new() { ["Campo"] = "Anio", ["Valor"] = año },
                    new() { ["Campo"] = "Asistencias", ["Valor"] = res.Asistencias },
                    new() { ["Campo"] = "Faltas", ["Valor"] = res.Faltas },
                    new() { ["Campo"] = "Retardos", ["Valor"] = res.Retardos },
                    new() { ["Campo"] = "RetardoDescuento", ["Valor"] = res.RetardoMin },
                    new() { ["Campo"] = "DobleTiempo", ["Valor"] = Hm(res.He2Min) },
                    new() { ["Campo"] = "TripleTiempo", ["Valor"] = Hm(res.He3Min) },
                    new() { ["Campo"] = "SalidasAnticipadas", ["Valor"] = res.SalidasAnt },
                    new() { ["Campo"] = "ExcesosComida", ["Valor"] = res.ExcesosComida },
                };
                // Incidence counts are added in key order, labelled with their TiposJustificante
                // name, or with the raw key when it has no name.
                foreach (var k in res.Incidencias.OrderBy(t => t.Key))
                    datos.Add(new Dictionary<string, object?>
                    { ["Campo"] = AsistenciaCalculo.TiposJustificante.GetValueOrDefault(k.Key, k.Key), ["Valor"] = k.Value });
                // Each key of the model becomes its own sheet. The placeholder row keeps the Dias
                // sheet from being empty.
                var modelo = new Dictionary<string, object?>
                {
                    ["Periodos"] = datos,
                    ["Dias"] = filasXlsx.Count > 0
                        ? filasXlsx
                        : new List<Dictionary<string, object?>> { new() { ["Fecha"] = "Sin días reportados" } },
                };
                var ms = new MemoryStream();
                MiniExcelLibs.MiniExcel.SaveAs(ms, modelo, printHeader: true, sheetName: "Semanal");
                // The stream is rewound after writing; otherwise the response would start at its
                // end and send no bytes.
                ms.Position = 0;
                // Commas are stripped from the name before it is used in the download file name.
                var nombreSeg = nombre.Replace(",", "").Trim();
                return File(ms,
                    "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                    $"Reporte_{nombreSeg}_{año}.xlsx");
            }

            // The JSON uses short property names per day. nombres maps each incidence key to its
            // label.
            return Ok(new
            {
                id,
                anio = año,
                nombre,
                puesto,
                ingreso = fIngreso?.ToString("yyyy-MM-dd"),
                totales = res,
                nombres = res.Incidencias.Keys
                    .ToDictionary(k => k, k => AsistenciaCalculo.TiposJustificante.GetValueOrDefault(k, k)),
                dias = celdas.Select(c => new
                {
                    f = c.Fecha, c = c.Codigo, cl = c.Clase, t = c.Texto, e = c.Entrada, s = c.Salida,
                    he = c.HeMin
                })
            });
        }
        catch (Exception ex)
        {
            // The logged year is the resolved one, not the raw query value.
            _log.LogError(ex, "Error en tabla de asistencia. Emp {Id}, {Anio}", id, año);
            return StatusCode(500, new { mensaje = "Error al generar la tabla de asistencia." });
        }
    }
}
