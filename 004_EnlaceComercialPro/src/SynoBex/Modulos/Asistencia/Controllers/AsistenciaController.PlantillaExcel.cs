/*
 * Builds and downloads an Excel template for bulk-loading attendance. It opens a connection and
 * stops early if the table check fails. It then loads employee rows for the requested work center
 * and narrows them to the caller's scope. Each row becomes a "Carga" sheet line with blank columns
 * to fill in, next to a "Datos Ejemplo" sheet of sample codes.
 */
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        [HttpGet("plantilla")]
        public async Task<IActionResult> PlantillaExcel([FromQuery] int? centro)
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                // If the table check fails, SinTabla's response is returned before any scope or
                // data query runs.
                if (!await TablaAsync(cn)) return SinTabla();
                var alcance = await AlcanceAsync(cn);
                // A missing, zero or negative centro is passed as null, so centro=0 and centro=-3
                // behave the same.
                var rows = await _asis.PlantillaDatosAsync(cn, centro > 0 ? centro : null);
                // A null scope leaves every row; otherwise only rows whose IdCentro is in the
                // scope remain.
                if (alcance is not null) rows = rows.Where(x => alcance.Contains(x.IdCentro)).ToList();
                // Horario needs Ent; with Ent 08:00 and Sal 17:00 it reads "08:00-17:00|" followed
                // by Dias.
                var data = rows.Select(x => new Dictionary<string, object?>{
                    ["Código"] = x.Codigo ?? "",
                    ["Nombre"] = x.Nombre ?? "",
                    ["Departamento"] = x.Departamento ?? "",
                    ["Centro"] = x.Centro ?? "",
                    ["Turno"] = x.Turno ?? "",
                    ["Horario"] = x.Ent.HasValue ? $"{x.Ent:hh\\:mm}-{x.Sal:hh\\:mm}|{x.Dias}" : "",
                    ["Fecha"] = "",
                    ["Tipo"] = "",
                    ["Hora Entrada"] = "",
                    ["Hora Salida"] = "",
                    ["Retardo (min)"] = ""
                }).ToList();
                var ejemplos = new Dictionary<string, object?>[] {
                    new Dictionary<string, object?>{["Código"]="06455A08"},
                    new Dictionary<string, object?>{["Código"]="31B0E959"},
                    new Dictionary<string, object?>{["Código"]="PCE01"},
                    new Dictionary<string, object?>{["Código"]="PCE02"},
                    new Dictionary<string, object?>{["Código"]="PCE03"}
                };
                // Each key becomes a sheet name, and with printHeader each dictionary key becomes
                // a column header.
                var sheets = new Dictionary<string, object?> {
                    ["Carga"] = data,
                    ["Datos Ejemplo"] = ejemplos
                };
                var ms = new MemoryStream();
                MiniExcelLibs.MiniExcel.SaveAs(ms, sheets, printHeader: true);
                // Rewinds the stream after writing, so the response is read from the start rather
                // than from the end.
                ms.Position = 0;
                // The file name uses the server's local date, e.g. CargaAsistencia_ followed by
                // yyyyMMdd.
                return File(ms, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", $"CargaAsistencia_{DateTime.Now:yyyyMMdd}.xlsx");
            }
            catch (Exception ex) { _log.LogError(ex, "Plantilla asistencia"); return StatusCode(500, new { mensaje = "No fue posible descargar la plantilla" }); }
        }
    }
}
