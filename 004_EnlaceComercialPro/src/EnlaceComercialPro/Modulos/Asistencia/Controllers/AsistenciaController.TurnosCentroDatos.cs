using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.AspNetCore.Mvc;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

// Members of the controller written from their callers in the Justificar and TurnosCentro pieces.
public partial class AsistenciaController
{
    // A change that falls in a week already closed for payroll is refused.
    private IActionResult SemanaCerrada() =>
        StatusCode(409, new { mensaje = "Nómina cerrada en los días seleccionados" });

    /// <summary>
    /// Keeps the text before the first hyphen, trimmed, so "Ventas - Norte" and "Ventas" fall
    /// into the same group; null becomes an empty string.
    /// </summary>
    private static string DeptoDe(string? depto)
        => (depto ?? "").Split('-')[0].Trim();

    /// <summary>Null when the centre is an active one; else the answer to give.</summary>
    private async Task<IActionResult?> CentroValidoAsync(IDbConnection db, int centroId)
    {
        if (centroId <= 0) return BadRequest(new { mensaje = "Centro de trabajo inválido." });
        if (!await PersonalDatos.CentroActivoExisteAsync(db, centroId))
            return NotFound(new { mensaje = "No se encontró el centro de trabajo." });
        return null;
    }

    private static Task<List<TurnoCentroRow>> TurnosDelCentroAsync(IDbConnection db, int centroId)
        => TurnosDelCentroAsync(db, centroId, null);
}

public partial class AsistenciaController
{
    private const string PeriodoCerradoMsg = "Nómina cerrada en los días seleccionados";

    private sealed partial class ContextoGestion
    {
        public bool CentroPermitido(int? centroId) => Gestiona(centroId);
    }
}
