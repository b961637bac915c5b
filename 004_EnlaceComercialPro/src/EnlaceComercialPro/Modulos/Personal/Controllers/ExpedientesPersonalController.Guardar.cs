/*
 * The save of an employee file, written from its callers (the mobile API's Guardar and Baja, which
 * read Message and idExistente from a refusal): Normalizar cleans and checks the data, then, in one
 * transaction, the CURP and the payroll code are checked against other files and the record is
 * inserted (Id 0) or updated through ExpedientesDatos. A file saved as BAJA loses its app access.
 */
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class ExpedientesPersonalController
{
    /// <summary>Alta (Id 0) o edición de un expediente.</summary>
    [HttpPost("")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Guardar([FromBody] ExpedienteDto d)
    {
        if (d == null) return BadRequest(new { Message = "Faltan los datos del trabajador." });
        var errores = Normalizar(d);
        if (errores.Count > 0) return BadRequest(new { Message = string.Join(" ", errores), errores });
        try
        {
            using var db = Db(); await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();
            using var tx = db.BeginTransaction();
            if (d.Curp != null && await ExpedientesDatos.OtroConCurpAsync(db, tx, d.Curp, d.Id > 0 ? d.Id : null) is int otro)
                return Conflict(new { Message = "Ya existe un expediente con esa CURP.", idExistente = otro });
            var id = d.Id;
            if (id > 0)
            {
                if (await ExpedientesDatos.ActualizarAsync(db, tx, d, Usuario) == 0)
                    return NotFound(new { Message = "No se encontró el empleado." });
            }
            else id = await ExpedientesDatos.InsertarAsync(db, tx, d, Usuario);
            if (!string.IsNullOrEmpty(d.CodigoNomina) && await ExpedientesDatos.ConCodigoNominaAsync(db, tx))
            {
                var (otroId, otroNombre) = await ExpedientesDatos.OtroConCodigoAsync(db, tx, d.CodigoNomina, id);
                if (otroId > 0)
                    return Conflict(new { Message = $"El código de nómina {d.CodigoNomina} ya es de {otroNombre}.", idExistente = otroId });
                await ExpedientesDatos.GuardarCodigoNominaAsync(db, tx, id, d.CodigoNomina);
            }
            tx.Commit();
            await db.RegistrarActividadAsync(Usuario, d.Id > 0 ? "EXPEDIENTE_EDICION" : "EXPEDIENTE_ALTA",
                $"Expediente #{id} · {d.NombreCompleto}", Ip);
            if (d.Estatus == "BAJA") await QuitarAppPorBajaAsync(id);
            return Ok(new { success = true, id });
        }
        catch (Exception ex)
        { _log.LogError(ex, "expedientes guardar"); return StatusCode(500, new { Message = MsgError }); }
    }
}
