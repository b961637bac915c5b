/*
 * Models one shift period with a start, optional end, optional shift id and note.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public readonly record struct TurnoPeriodo(DateTime Inicio, DateTime? Fin, int? TurnoId, string? Nota = null);
