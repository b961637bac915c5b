/*
 * Routes calls to the attendance module's data, service and controller routines. Each method hands
 * its arguments, in the same order, to a single target and returns that target's result or task as
 * is. None of the methods awaits, opens, commits or disposes anything, so the caller keeps
 * ownership of every connection and transaction and must await each returned task itself. Every
 * method takes a trailing int variante, but only ChecadorPorClaveAsync and PrimerTurnoCentroAsync branch on it. The methods share no
 * state, so any call order is up to the targets themselves.
 */
#nullable enable

internal static partial class Despacho
{
    /// <summary>
    /// Runs inside the caller's transaction, which must belong to conexion. hasta comes before
    /// desde here; hasta may be null and desde may not. Both travel in this order, so positional
    /// callers must keep them straight. The int the target yields comes back unchanged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> PonerDescansoDesdeAsync(global::System.Data.IDbConnection conexion, global::System.Data.IDbTransaction transaccion, int empleadoId, string? tipo, global::System.DateTime? hasta, global::System.DateTime desde, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PersonalEscrituraDatos.PonerDescansoDesdeAsync(conexion, transaccion, empleadoId, tipo, hasta, desde, usuario); }
    /// <summary>
    /// Has no transaction parameter, so the target runs on conexion alone. tipo is required, while
    /// fecha and usuario may be null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> PonerDescansoAsync(global::System.Data.IDbConnection conexion, int empleadoId, string tipo, global::System.DateTime? fecha, string? usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PersonalEscrituraDatos.PonerDescansoAsync(conexion, empleadoId, tipo, fecha, usuario); }
    /// <summary>
    /// nombre and centroId reach the target as null when omitted. activo is always sent, since a
    /// bool has no null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> ActualizarDispositivoAsync(global::System.Data.IDbConnection conexion, int id, string? nombre, int? centroId, bool activo, string usuario, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.ActualizarAsync(conexion, id, nombre, centroId, activo, usuario); }
    /// <summary>
    /// token is passed through exactly as received; this method neither creates nor checks it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> InsertarDispositivoAsync(global::System.Data.IDbConnection conexion, string nombre, int? centroId, string token, string usuario, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.InsertarAsync(conexion, nombre, centroId, token, usuario); }
    /// <summary>
    /// The same List instance reaches the target, empty or not, together with rol. The int result
    /// is whatever the target returns.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> CuantosUsuariosExistenAsync(global::System.Data.IDbConnection conexion, global::System.Collections.Generic.List<string> usuarios, string rol, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.UsuariosDatos.CuantosExistenAsync(conexion, usuarios, rol); }
    /// <summary>
    /// usuarios is handed on without being materialized, so a lazy sequence is evaluated only when
    /// the target enumerates it. The task carries no value.
    /// </summary>
    internal static global::System.Threading.Tasks.Task ReemplazarEncargadosAsync(global::System.Data.IDbConnection conexion, int id, global::System.Collections.Generic.IEnumerable<string> usuarios, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.EncargadosDatos.ReemplazarAsync(conexion, id, usuarios, usuario); }
    /// <summary>
    /// fecha is not truncated to its date here, so any time component reaches the target as given.
    /// </summary>
    internal static global::System.Threading.Tasks.Task EliminarFestivoAsync(global::System.Data.IDbConnection conexion, global::System.DateTime fecha, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.FestivosDatos.EliminarAsync(conexion, fecha); }
    /// <summary>
    /// Takes the same untruncated fecha shape as EliminarFestivoAsync, plus descripcion and usuario. Under the
    /// nullable context those are non-null only at compile time; a null still reaches the target at
    /// run time.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarFestivoAsync(global::System.Data.IDbConnection conexion, global::System.DateTime fecha, string descripcion, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.FestivosDatos.GuardarAsync(conexion, fecha, descripcion, usuario); }
    /// <summary>
    /// id and orden are both int and go in that order, so swapping them compiles and addresses a
    /// different entry.
    /// </summary>
    internal static global::System.Threading.Tasks.Task QuitarFirmaAsync(global::System.Data.IDbConnection conexion, int id, int orden, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.FirmasDatos.QuitarAsync(conexion, id, orden); }
    /// <summary>
    /// Uses the same id and orden pair, in the same order, as QuitarFirmaAsync, then adds nombre, puesto and
    /// usuario.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarFirmaAsync(global::System.Data.IDbConnection conexion, int id, int orden, string nombre, string puesto, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.FirmasDatos.GuardarAsync(conexion, id, orden, nombre, puesto, usuario); }
    /// <summary>
    /// Twelve arguments go through in order. conId, archivo, comentario and resuelto are the
    /// nullable ones. desde and hasta are both plain DateTime, so a swapped pair still compiles.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> InsertarJustificanteAsync(global::System.Data.IDbConnection conexion, int empleadoId, string tipo, global::System.DateTime desde, global::System.DateTime hasta, string motivo, string estatus, string usuario, int? conId, string? archivo, string? comentario, global::System.DateTime? resuelto, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.InsertarAsync(conexion, empleadoId, tipo, desde, hasta, motivo, estatus, usuario, conId, archivo, comentario, resuelto); }
    /// <summary>
    /// Checks within the caller's transaction, so rows that transaction has already written are
    /// visible to the target. empleadoId and otroEmpleadoId are both int, so their order matters.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> HayChoquePermutaAsync(global::System.Data.IDbConnection conexion, global::System.Data.IDbTransaction transaccion, int empleadoId, int otroEmpleadoId, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.HayChoqueAsync(conexion, transaccion, empleadoId, otroEmpleadoId, desde, hasta); }
    /// <summary>
    /// Shares the transaction with HayChoquePermutaAsync, so a check through HayChoquePermutaAsync and an insert here can sit in one
    /// unit of work. solicita is an int here, unlike the string Solicita in the tuples of JustificantesPendientesAsync and
    /// PermutasPendientesAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> InsertarPermutaAsync(global::System.Data.IDbConnection conexion, global::System.Data.IDbTransaction transaccion, int empleadoId, int solicita, global::System.DateTime desde, global::System.DateTime hasta, int? conId, string? motivo, bool aprobada, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.InsertarAsync(conexion, transaccion, empleadoId, solicita, desde, hasta, conId, motivo, aprobada, usuario); }
    /// <summary>
    /// Takes no filter; the full List of named tuples the target produces comes back, with
    /// IdDepartamento possibly null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int Id, string Codigo, string Nombre, int? IdDepartamento)>> TurnosRotativosAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.RotativosAsync(conexion); }
    /// <summary>
    /// Returns AsistenciaCalculo.Turno, the same type TurnoActivoPorIdAsync and PrimerTurnoCentroAsync produce and SiguienteTipoChecada and TextoChecada
    /// consume, so results can feed those calls directly.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno>> TurnosPorIdsAsync(global::System.Data.IDbConnection conexion, global::System.Collections.Generic.List<int> ids, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.PorIdsAsync(conexion, ids); }
    /// <summary>
    /// centroId is a plain int here, unlike the nullable centroId taken by PrimerTurnoCentroAsync and PlantillaTurnosAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> NombreTurnoRepetidoAsync(global::System.Data.IDbConnection conexion, int id, string nombre, int centroId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.NombreRepetidoAsync(conexion, id, nombre, centroId); }
    /// <summary>
    /// The update path takes id separately from turno and returns an int. The insert in InsertarTurnoAsync takes
    /// only turno and returns a Task with no value.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> ActualizarTurnoAsync(global::System.Data.IDbConnection conexion, int id, global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.TurnoGuardar turno, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.ActualizarAsync(conexion, id, turno); }
    /// <summary>
    /// Sends the same TurnoGuardar shape as ActualizarTurnoAsync, but with no id.
    /// </summary>
    internal static global::System.Threading.Tasks.Task InsertarTurnoAsync(global::System.Data.IDbConnection conexion, global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.TurnoGuardar turno, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.InsertarAsync(conexion, turno); }
    /// <summary>
    /// Yields an IEnumerable rather than a List, so callers needing Count or indexing must
    /// materialize it. Aplicado, Codigo, Nombre, TipoPeriodo and Cambio may be null; Mot and FAct
    /// may not.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<(int IdN, global::System.DateTime Inicio, global::System.DateTime? Aplicado, string? Codigo, string? Nombre, string? TipoPeriodo, string? Cambio, string Mot, global::System.DateTime FAct)>> HistorialTurnosAsync(global::System.Data.IDbConnection conexion, int empleadoId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.TurnoHistorialDatos.HistorialAsync(conexion, empleadoId); }
    /// <summary>
    /// Rows come back as List&lt;object&gt;, so callers get no compile-time shape. estatus is
    /// passed as given.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<object>> ListaJustificantesAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, string estatus, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.ListaAsync(conexion, desde, hasta, estatus); }
    /// <summary>
    /// Returns a value tuple, which itself cannot be null; FechaIngreso is its only nullable field.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(string NombreCompleto, string Puesto, global::System.DateTime? FechaIngreso)> NombrePuestoIngresoAsync(global::System.Data.IDbConnection conexion, int empleadoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.NombrePuestoIngresoAsync(conexion, empleadoId); }
    /// <summary>
    /// dia keeps any time component and is passed untruncated, together with tipo.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> TieneTipoEnDiaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime dia, string tipo, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.EmpleadoAppDatos.TieneTipoEnDiaAsync(conexion, empleadoId, dia, tipo); }
    /// <summary>
    /// Vacacion and Incapacidad come back as ints per Codigo, each paired with its own Desde and
    /// Hasta.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<(string Codigo, int Vacacion, int Incapacidad, global::System.DateTime Desde, global::System.DateTime Hasta)>> PeriodosDeRangoAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.PeriodosDeRangoAsync(conexion, desde, hasta); }
    /// <summary>
    /// Unlike PermutasPendientesAsync, this takes no centroId filter, returns Solicita as an int and adds Nombre,
    /// Motivo and the Resuelto fields.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int Id, int EmpleadoId, string Codigo, int Solicita, string Nombre, global::System.DateTime InicioDia, global::System.DateTime FinDia, int? ConId, string? ConCodigo, string? ConNombre, string? Motivo, string? Estatus, string? ResueltoPor, string? ResueltoNombre)>> ListaPermutasAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.ListaAsync(conexion, desde, hasta); }
    /// <summary>
    /// Takes an int array rather than the List used by most id lookups here. An empty array passes
    /// through as is.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpPerm>> EmpleadosParaPermutaAsync(global::System.Data.IDbConnection conexion, int[] ids, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ParaPermutaAsync(conexion, ids); }
    /// <summary>
    /// Unlike HayChoquePermutaAsync, this takes no transaction and returns an (Id, Motivo) tuple instead of a bool.
    /// excluirId may be null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(int Id, string Motivo)> ChoquePermutaAsync(global::System.Data.IDbConnection conexion, int empleadoId, int otroEmpleadoId, global::System.DateTime desde, global::System.DateTime hasta, int? excluirId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.ChoqueAsync(conexion, empleadoId, otroEmpleadoId, desde, hasta, excluirId); }
    /// <summary>
    /// centroId may be null, and is passed as null in that case.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.PlantillaRow>> PlantillaTurnosAsync(global::System.Data.IDbConnection conexion, int? centroId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.PlantillaTurnosAsync(conexion, centroId); }
    /// <summary>
    /// checadaId is a long, matching the long checada ids in ChecadaParaRevisarAsync, RevisarChecadaAsync, ChecadasEnRevisionAsync and PonerChecoEnAsync. The string
    /// result may be null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<string?> FotoChecadaEmpleadoAsync(global::System.Data.IDbConnection conexion, long checadaId, int empleadoId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.FotoDeEmpleadoAsync(conexion, checadaId, empleadoId); }
    /// <summary>
    /// Fecha comes back as a nullable string rather than a DateTime, so any date parsing is left to
    /// the caller.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int IdN, string Nombre, string Codigo, int EsTurno, string? Fecha)>> PersonalDelAnioAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.DelAnioAsync(conexion, desde, hasta); }
    /// <summary>
    /// Returns a non-null IdTurno with nullable Cent and Depto. TurnoYCentroAsync instead returns nullable Turno
    /// and Centro and no department, so choose by which fields must be present.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(int IdTurno, int? Cent, int? Depto)> IdTurnoYCentroAsync(global::System.Data.IDbConnection conexion, int empleadoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.IdTurnoYCentroAsync(conexion, empleadoId); }
    /// <summary>
    /// Yields the AsistenciaCalculo.Checada type for one employee between desde and hasta, as an
    /// IEnumerable.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Checada>> ChecadasEnVentanaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.EnVentanaAsync(conexion, empleadoId, desde, hasta); }
    /// <summary>
    /// minutos and minutosAutorizados are both int and go in that order. For example, minutos 95
    /// and minutosAutorizados 60 are sent as (95, 60), and a swap still compiles.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarHorasExtraAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime fecha, int minutos, int minutosAutorizados, string estatus, string comentario, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.HorasExtraDatos.GuardarAsync(conexion, empleadoId, fecha, minutos, minutosAutorizados, estatus, comentario, usuario); }
    /// <summary>
    /// Resolves without a transaction and returns no value; aprobar is a plain bool chosen by the
    /// caller.
    /// </summary>
    internal static global::System.Threading.Tasks.Task ResolverJustificanteAsync(global::System.Data.IDbConnection conexion, int id, bool aprobar, string comentario, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.ResolverAsync(conexion, id, aprobar, comentario, usuario); }
    /// <summary>
    /// transaccion sits last here, after usuario, unlike PonerDescansoDesdeAsync, HayChoquePermutaAsync and InsertarPermutaAsync, where it follows
    /// conexion. The int result comes back unchanged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> ResolverPermutaAsync(global::System.Data.IDbConnection conexion, int id, bool aprobar, string comentario, string usuario, global::System.Data.IDbTransaction transaccion, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.ResolverAsync(conexion, id, aprobar, comentario, usuario, transaccion); }
    /// <summary>
    /// The nullable RevRow result must be checked before use. ChecadasEnRevisionAsync returns the same type as a List.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.RevRow?> ChecadaParaRevisarAsync(global::System.Data.IDbConnection conexion, long checadaId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.ParaRevisarAsync(conexion, checadaId); }
    /// <summary>
    /// Takes the same long checadaId as ChecadaParaRevisarAsync, plus aprobar, and returns the target's int as is.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> RevisarChecadaAsync(global::System.Data.IDbConnection conexion, long checadaId, bool aprobar, string comentario, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.RevisarAsync(conexion, checadaId, aprobar, comentario, usuario); }
    /// <summary>
    /// ids is a long array, matching the other checada lookups.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.RevRow>> ChecadasEnRevisionAsync(global::System.Data.IDbConnection conexion, long[] ids, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.EnRevisionAsync(conexion, ids); }
    /// <summary>
    /// The result has three states: true, false and null. Callers must treat null separately from
    /// false.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool?> PeriodoAfectadoAsync(global::System.Data.IDbConnection conexion, int periodoId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.PeriodoAfectadoAsync(conexion, periodoId); }
    /// <summary>
    /// The returned ids are not paired with the codigos that produced them; nothing here maps one
    /// to the other.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<int>> IdsPorCodigosAsync(global::System.Data.IDbConnection conexion, global::System.Collections.Generic.List<string> codigos, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.IdsPorCodigosAsync(conexion, codigos); }
    /// <summary>
    /// soloEnviadas is forwarded as given and changes nothing in this method.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> IncidenciasEnviadasAsync(global::System.Data.IDbConnection conexion, int periodoId, global::System.Collections.Generic.List<int> empleadoIds, bool soloEnviadas, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.IncidenciasEnviadasAsync(conexion, periodoId, empleadoIds, soloEnviadas); }
    /// <summary>
    /// Its List&lt;int&gt; result has the type MovimientosEnviadosAsync takes as conceptoIds, so the two can be
    /// chained.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<int>> IdsPercepcionesAsync(global::System.Data.IDbConnection conexion, global::System.Collections.Generic.List<int> conceptos, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.IdsPercepcionesAsync(conexion, conceptos); }
    /// <summary>
    /// Importe is a decimal, so amounts keep exact base-ten values. EnviadosMov is an int.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(int EnviadosMov, decimal Importe)> MovimientosEnviadosAsync(global::System.Data.IDbConnection conexion, int periodoId, global::System.Collections.Generic.List<int> empleadoIds, global::System.Collections.Generic.List<int> conceptoIds, bool soloEnviados, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.MovimientosEnviadosAsync(conexion, periodoId, empleadoIds, conceptoIds, soloEnviados); }
    /// <summary>
    /// centroId may be null. Rows come back as an IEnumerable whose Raw, ModoRaw, Photo, Source,
    /// Placa and Kind fields may each be null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<(long Id, int EmpleadoId, global::System.DateTime Fecha, string? Raw, string? ModoRaw, string? Photo, string? Source, string? Placa, int? Kind)>> ChecadasRevisionPeriodoAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int? centroId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.EnRevisionPeriodoAsync(conexion, desde, hasta, centroId); }
    /// <summary>
    /// Returns an IEnumerable with a string Solicita. The permutas counterpart, PermutasPendientesAsync, returns a
    /// List.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<(int IdTipo, int EmpleadoId, string Codigo, global::System.DateTime InicioDia, global::System.DateTime FinDia, string? Tipo, string? Solicita, string? ConCodigo, string? ConNombre, int? ConId)>> JustificantesPendientesAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int? centroId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.JustificantesDatos.PendientesPeriodoAsync(conexion, desde, hasta, centroId); }
    /// <summary>
    /// Has the same desde, hasta and centroId inputs as JustificantesPendientesAsync, but returns a List with an int Id and
    /// an Estatus field.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int Id, int EmpleadoId, string Codigo, string Solicita, global::System.DateTime InicioDia, global::System.DateTime FinDia, string? Estatus, string? ConCodigo, string? ConNombre, int? ConId)>> PermutasPendientesAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int? centroId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.PendientesPeriodoAsync(conexion, desde, hasta, centroId); }
    /// <summary>
    /// Aplicado is non-null here, unlike the nullable Aplicado in HistorialTurnosAsync's rows.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int IdN, global::System.DateTime Inicio, string? Codigo, string? Nombre, string? Motivo, global::System.DateTime Aplicado)>> ExclusionesDetalleAsync(global::System.Data.IDbConnection conexion, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ExclusionesDatos.RangoDetalleAsync(conexion, desde, hasta); }
    /// <summary>
    /// A key mapped to null differs from an absent key. TryGetValue returns true with null for the
    /// first and false for the second.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.Dictionary<int, int?>> CentrosDeEmpleadosAsync(global::System.Data.IDbConnection conexion, global::System.Collections.Generic.List<int> empleadoIds, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.CentrosDeAsync(conexion, empleadoIds); }
    /// <summary>
    /// Takes only empleadoId, fecha and usuario; ExcluirEmpleadoDiaAsync adds tipo and motivo for the same empleadoId
    /// and fecha pair.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> IncluirEmpleadoDiaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime fecha, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ExclusionesDatos.IncluirAsync(conexion, empleadoId, fecha, usuario); }
    /// <summary>
    /// Both tipo and motivo are strings, so their order must be kept.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> ExcluirEmpleadoDiaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime fecha, string tipo, string motivo, string usuario, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ExclusionesDatos.ExcluirAsync(conexion, empleadoId, fecha, tipo, motivo, usuario); }
    /// <summary>
    /// Both fields may be null; see IdTurnoYCentroAsync for the variant with a non-null turno id.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(int? Turno, int? Centro)> TurnoYCentroAsync(global::System.Data.IDbConnection conexion, int empleadoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.TurnoYCentroAsync(conexion, empleadoId); }
    /// <summary>
    /// cantidad reaches the target as given; this method does not bound it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<(string Codigo, global::System.DateTime Fecha)>> SalidasDispositivoAsync(global::System.Data.IDbConnection conexion, int dispositivoId, int cantidad, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.SalidasAsync(conexion, dispositivoId, cantidad); }
    /// <summary>
    /// codigo and desde are passed with empleadoId; the result is a List of
    /// EmpleadoAppDatos.Solicitud.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::SynoBex.Modulos.Asistencia.Datos.EmpleadoAppDatos.Solicitud>> SolicitudesEmpleadoAsync(global::System.Data.IDbConnection conexion, int empleadoId, string codigo, global::System.DateTime desde, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.EmpleadoAppDatos.SolicitudesAsync(conexion, empleadoId, codigo, desde); }
    /// <summary>
    /// This is the only method here that requires a SqlConnection rather than an IDbConnection. Its
    /// target is a static method on AsistenciaController, and the result is keyed by string.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.Dictionary<string, global::EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.HorarioStd>> HorariosStdAsync(global::Microsoft.Data.SqlClient.SqlConnection conexion, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.HorariosStdAsync(conexion); }
    /// <summary>
    /// Takes no filter; IdRefCentro and IdTurno may be null in each row.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int Id, int? IdRefCentro, string NombreCompleto, int? IdTurno)>> ActivosConCentroYTurnoAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ActivosConCentroYTurnoAsync(conexion); }
    /// <summary>
    /// Matches by nombre alone, returning every (Id, IdRefCentro) pair the target finds.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int Id, int IdRefCentro)>> TurnosConNombreAsync(global::System.Data.IDbConnection conexion, string nombre, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.ConNombreEnCentrosAsync(conexion, nombre); }
    /// <summary>
    /// transaccion comes after centroId here. It must belong to conexion.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.TurnoCentroRow>> TurnosDelCentroAsync(global::System.Data.IDbConnection conexion, int centroId, global::System.Data.IDbTransaction transaccion, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.DelCentroAsync(conexion, centroId, transaccion); }
    /// <summary>
    /// Takes a non-null centroId, unlike the nullable one in PlantillaTurnosAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpDepto>> EmpleadosCentroCodigoAsync(global::System.Data.IDbConnection conexion, int centroId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.DeCentroConCodigoAsync(conexion, centroId); }
    /// <summary>
    /// Takes no arguments beyond the connection.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpXl>> EmpleadosParaExcelAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ParaExcelAsync(conexion); }
    /// <summary>
    /// Returns the same TurnoCentroRow type as TurnosDelCentroAsync, but with no centro filter and no transaction.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.TurnoCentroRow>> TurnosActivosConCentroAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.ActivosConCentroAsync(conexion); }
    /// <summary>
    /// Ord comes back with each Nombre, so ordering can be applied on it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(string Nombre, int Ord)>> ZonasSalarioAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.ZonasSalarioAsync(conexion); }
    /// <summary>
    /// Rows carry Rp, Nombre and Ord.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(string Rp, string Nombre, int Ord)>> RegistrosPatronalesAsync(global::System.Data.IDbConnection conexion, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.NominaLecturaDatos.RegistrosPatronalesAsync(conexion); }
    /// <summary>
    /// Runs synchronously with no database. For example, valor 120 with minimo 0 and maximo 60
    /// gives 60, valor -5 gives 0, and 30 stays 30. Math.Clamp throws ArgumentException when minimo
    /// exceeds maximo.
    /// </summary>
    internal static long AcotarLargo(long valor, long minimo, long maximo, int variante)
    { return global::System.Math.Clamp(valor, minimo, maximo); }
    /// <summary>
    /// Runs synchronously and touches no connection. The Analisis value is passed on unchanged.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.Pista PistaRostro(global::EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.Analisis analisis, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.PistaDe(analisis); }
    /// <summary>
    /// Checks by Guid uid and returns the target's bool.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> ChecadaExisteUidAsync(global::System.Data.IDbConnection conexion, global::System.Guid uid, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.ExistePorUidAsync(conexion, uid); }
    /// <summary>
    /// variante picks the lookup. When it is 1, clave goes to ChecadorPorPinHashAsync; any other
    /// value, such as 0 or 2, sends it to ChecadorPorGafeteAsync. Both return the nullable
    /// EmpleadoChecador that ChecadorPorIdAsync also returns.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpleadoChecador?> ChecadorPorClaveAsync(global::System.Data.IDbConnection conexion, string clave, int variante)
    { return variante == 1 ? global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ChecadorPorPinHashAsync(conexion, clave) : global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ChecadorPorGafeteAsync(conexion, clave); }
    /// <summary>
    /// A null result differs from any date, so callers must handle it before comparing times.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.DateTime?> PinBloqueoHastaAsync(global::System.Data.IDbConnection conexion, int dispositivoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.PinBloqueoHastaAsync(conexion, dispositivoId); }
    /// <summary>
    /// Dims arrives as a raw byte array per EmpleadoId. centroId may be null.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(int EmpleadoId, byte[] Dims)>> CandidatosRostroAsync(global::System.Data.IDbConnection conexion, int? centroId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.RostrosDatos.CandidatosAsync(conexion, centroId); }
    /// <summary>
    /// Returns the same nullable EmpleadoChecador as ChecadorPorClaveAsync, looked up by id.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EmpleadoChecador?> ChecadorPorIdAsync(global::System.Data.IDbConnection conexion, int empleadoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.PersonalDatos.ChecadorPorIdAsync(conexion, empleadoId); }
    /// <summary>
    /// version, bateria and desfase may each be null, and are sent as null when absent.
    /// </summary>
    internal static global::System.Threading.Tasks.Task ReportarRelojAsync(global::System.Data.IDbConnection conexion, int dispositivoId, string? version, int? bateria, int? desfase, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.RelojAsync(conexion, dispositivoId, version, bateria, desfase); }
    /// <summary>
    /// variante picks the lookup. When it is 1, the call goes to PrimeroDelCentroAsync; any other
    /// value goes to PrimeroDelCentroOSinCentroAsync. centroId may be null in both cases.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno?> PrimerTurnoCentroAsync(global::System.Data.IDbConnection conexion, int? centroId, int variante)
    { return variante == 1 ? global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.PrimeroDelCentroAsync(conexion, centroId) : global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.PrimeroDelCentroOSinCentroAsync(conexion, centroId); }
    /// <summary>
    /// Runs synchronously. The result is typed only as object, and umbral passes through as a
    /// double.
    /// </summary>
    internal static object RespuestaGuiaRostro(global::EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.Analisis analisis, double umbral, int variante)
    { return global::SynoBex.Modulos.Asistencia.Controllers.AsistenciaKioscoController.RespuestaGuia(analisis, umbral); }
    /// <summary>
    /// Rows carry a long Id, a Fecha and a nullable Raw.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<(long Id, global::System.DateTime Fecha, string? Raw)>> UltimasChecadasAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime desde, global::System.DateTime hasta, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.UltimasAsync(conexion, empleadoId, desde, hasta); }
    /// <summary>
    /// Runs synchronously. ultimaFecha and turno may be null, while ultimoTipo may not. The result
    /// is a nullable string.
    /// </summary>
    internal static string? SiguienteTipoChecada(string ultimoTipo, global::System.DateTime? ultimaFecha, global::System.DateTime ahora, global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno? turno, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Servicios.TipoAutomatico.Siguiente(ultimoTipo, ultimaFecha, ahora, turno); }
    /// <summary>
    /// fecha is passed with both ids, and the bool comes back unchanged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> CentroPermitidoAsync(global::System.Data.IDbConnection conexion, int empleadoId, int centroId, global::System.DateTime fecha, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.EmpleadoLugaresDatos.CentroPermitidoAsync(conexion, empleadoId, centroId, fecha); }
    /// <summary>
    /// Thirteen arguments go through in order, with several nullable ones, including similitud. The
    /// long result has the same type as checadaId in PonerChecoEnAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<long> InsertarChecadaTabletaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime fecha, string tipo, int dispositivoId, int? centroId, string? foto, string modo, bool enRevision, global::System.Guid? uid, string? placa, string? origen, decimal? similitud, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.InsertarTabletaAsync(conexion, empleadoId, fecha, tipo, dispositivoId, centroId, foto, modo, enRevision, uid, placa, origen, similitud); }
    /// <summary>
    /// centroId may be null, while checoEn may not.
    /// </summary>
    internal static global::System.Threading.Tasks.Task PonerChecoEnAsync(global::System.Data.IDbConnection conexion, long checadaId, string checoEn, int? centroId, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.PonerChecoEnAsync(conexion, checadaId, checoEn, centroId); }
    /// <summary>
    /// Runs synchronously. Unlike in SiguienteTipoChecada, turno must be non-null here; anterior may be null.
    /// </summary>
    internal static string TextoChecada(string tipo, global::System.DateTime fecha, global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno turno, global::System.DateTime? anterior, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.TextoChecada(tipo, fecha, turno, anterior); }
    /// <summary>
    /// The int? result must be checked for null before it is passed to TurnoActivoPorIdAsync, which takes a plain
    /// int.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int?> TurnoDelDiaAsync(global::System.Data.IDbConnection conexion, int empleadoId, global::System.DateTime dia, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Datos.PermutasDatos.TurnoDelDiaAsync(conexion, empleadoId, dia); }
    /// <summary>
    /// Returns the nullable Turno type shared with PrimerTurnoCentroAsync and TurnosPorIdsAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Turno?> TurnoActivoPorIdAsync(global::System.Data.IDbConnection conexion, int turnoId, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.TurnosDatos.ActivoPorIdAsync(conexion, turnoId); }
    /// <summary>
    /// A null result means the target returned no DispositivoKiosco for the token.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Asistencia.Modelos.DispositivoKiosco?> KioscoPorTokenAsync(global::System.Data.IDbConnection conexion, string token, int variante)
    { return global::SynoBex.Modulos.Asistencia.Datos.DispositivosDatos.ActivoPorTokenAsync(conexion, token); }
    /// <summary>
    /// Takes an IServiceProvider instead of a connection. The tuple result is nullable as a whole,
    /// so check HasValue before reading Tramo, NombreCompleto or Modo.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(string Tramo, string NombreCompleto, global::EnlaceComercialPro.Modulos.Asistencia.Modelos.EnlaceChecada Modo)?> ValidarEnlaceChecadaAsync(global::System.IServiceProvider servicios, string token, int variante)
    { return global::EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaEnlace.ValidarAsync(servicios, token); }
}
