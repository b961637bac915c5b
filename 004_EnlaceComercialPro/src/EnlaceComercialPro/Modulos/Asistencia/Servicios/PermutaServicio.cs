/*
 * The shift-swap service that AsistenciaController.ReglasYPermutas.cs hands its swap actions to, written from
 * its callers: the swap list of a range and the cancellation of an authorized swap over
 * PermutasDatos. The holiday compensation of the ReglasYPermutas piece (a worked holiday "DiaExtra" given back as
 * "DiaDado") has no store and no rule anywhere in the source, so GuardarAsync is compile-only; the
 * swap's resolution is served by the Supervision piece (the ReglasYPermutas piece's copy is [NonAction]), so ResolverAsync is
 * compile-only too.
 */
using System.Data;
using System.Data.SqlTypes;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

internal sealed class PermutaServicio(Func<SqlConnection> conexion)
{
    public sealed class PermutaUpsert
    {
        public DateTime? Desde { get; set; }
        public DateTime? Hasta { get; set; }
        public int IdA { get; set; }
        public int IdB { get; set; }
        public DateTime? DiaExtra { get; set; }
        public DateTime? DiaDado { get; set; }
        public string? Notas { get; set; }
        public string UsuarioSolicita { get; set; } = "";
    }

    public enum DecisionUpsert { Guardada, NoImportan, Invalida, Empleado, Incompatible, Periodo }

    /// <summary>Compile-only: the holiday compensation's store and rules are not in the source.</summary>
    public Task<(bool cambio, DecisionUpsert dec, string? razon, string? periodo, int idx, DateTime diaExtra, DateTime diaDado, string nombreA)>
        GuardarAsync(PermutaUpsert p, Func<int, Task<EmpPerm?>> buscarEmpleado, PeriodosNominaLector periodos)
        => throw new NotSupportedException("La compensación de día festivo no está en el código.");

    /// <summary>Permutas que se traslapan con el rango (sin límite el extremo que falte), con su estado leído por <paramref name="parseEstado"/>.</summary>
    public async Task<List<object>> ListarAsync(DateTime? desde, DateTime? hasta, Func<string?, string> parseEstado)
    {
        await using var db = conexion();
        await db.OpenAsync();
        if (!await PermutasDatos.TablaAsync(db)) return new();
        var filas = await PermutasDatos.ListaAsync(db, desde?.Date ?? SqlDateTime.MinValue.Value, hasta?.Date ?? SqlDateTime.MaxValue.Value.Date);
        return filas.Select(f => (object)new
        {
            id = f.PermutaId, idx = f.Idx, nombre = f.Nombre, dias = f.Cuantos, motivo = f.Motivo,
            desde = f.Desde, hasta = f.Hasta, totalP = f.TotalP, estado = parseEstado(f.Estado),
            creadoPor = f.CreadoPor, autorizadaPor = f.AutorizadaPor, canceladaPor = f.CanceladaPor,
            motivoCancelacion = f.MotivoCancelacion, motivoRechazo = f.MotivoRechazo
        }).ToList();
    }

    /// <summary>Compile-only: the Supervision piece resolves swaps ("permutas/resolver"); the ReglasYPermutas piece's copy is no action.</summary>
    public Task<(int status, object body)> ResolverAsync(int id, bool aprobar, string? nota, string usuario,
        Func<IDbConnection, IDbTransaction, int, EmpPerm, EmpPerm, List<Controllers.AsistenciaController.DiaPermuta>, Task> guardarDias)
        => throw new NotSupportedException("Las permutas se resuelven en permutas/resolver (parte .46).");

    /// <summary>
    /// Cancela una permuta autorizada y revierte en la misma transacción los cambios de turno que se
    /// aplicaron por ella (PermutasDatos.CancelarAsync).
    /// </summary>
    public async Task<(int status, object body)> CancelarAsync(int id, string usuario)
    {
        await using var db = conexion();
        await db.OpenAsync();
        if (!await PermutasDatos.TablaAsync(db)) return (404, new { ok = false, mensaje = "Permuta no encontrada." });
        var p = await PermutasDatos.ObtenerAsync(db, id);
        if (p.PermutaId == 0) return (404, new { ok = false, mensaje = "Permuta no encontrada." });
        if (p.Estado != "AUTORIZADA")
            return (400, new { ok = false, mensaje = "Solo se cancela una permuta autorizada." });
        await using var tx = await db.BeginTransactionAsync();
        await PermutasDatos.CancelarAsync(db, tx, id, usuario, "");
        await tx.CommitAsync();
        return (200, new { ok = true, id });
    }
}

/// <summary>
/// Periodos de nómina que se traslapan con un rango (sin límite el extremo que falte), de la empresa
/// de nómina de la petición; vacío si no hay una resuelta.
/// </summary>
internal sealed class PeriodosNominaLector(Func<Task<string?>> conexionNomina)
{
    public List<object> Listar(DateTime? desde, DateTime? hasta) => ListarAsync(desde, hasta).GetAwaiter().GetResult();

    private async Task<List<object>> ListarAsync(DateTime? desde, DateTime? hasta)
    {
        var cs = await conexionNomina();
        if (string.IsNullOrEmpty(cs)) return new();
        await using var db = new SqlConnection(cs);
        await db.OpenAsync();
        var filas = await NominaLecturaDatos.PeriodosEnRangoAsync(db, desde?.Date ?? SqlDateTime.MinValue.Value, hasta?.Date ?? SqlDateTime.MaxValue.Value.Date);
        return filas.Select(f => (object)new { tipo = f.Item1, periodo = f.Item2, ejercicio = f.Item3, inicio = f.Item4, fin = f.Item5 }).ToList();
    }
}
