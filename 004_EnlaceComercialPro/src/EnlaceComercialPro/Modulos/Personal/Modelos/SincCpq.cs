/*
 * Plain data holders for payroll staff sync: a payroll employee snapshot, a personnel file, sync
 * settings, a plan of sync actions, change-request and data-link rows, emergency contacts and
 * address and bank fields. The only computed member is ExpedienteSinc.Activo, and the defaults for
 * IntervaloMin and ValorNuevo come from calls to nsh.dltr and nsj.dltz. PlanSinc groups AccionSinc
 * entries with a set of held-back codes and an optional pause reason.
 */

namespace EnlaceComercialPro.Modulos.Personal.Modelos
{
    /// <summary>
    /// Codigo starts as an empty string rather than null, while every other field is nullable, so a
    /// value never set stays null.
    /// </summary>
    public sealed class FotoEmpleadoCpq
    {
        public string    Codigo          { get; set; } = "";
        public string?   Nombre          { get; set; }
        public string?   Curp            { get; set; }
        public string?   Rfc             { get; set; }
        public string?   Nss             { get; set; }
        public string?   Estado          { get; set; }
        public DateTime? FechaAlta       { get; set; }
        public DateTime? FechaReingreso  { get; set; }
        public DateTime? FechaBaja       { get; set; }
        public string?   Puesto          { get; set; }
        public string?   Departamento    { get; set; }
        public decimal?  Sd              { get; set; }
        public decimal?  Sdi             { get; set; }
        public string?   Periodicidad    { get; set; }
        // Compile-only: the snapshot's SELECT and INSERT text is not in the source.
        public static string Columnas => "";
        public static string Insert => "";
    }

    /// <summary>
    /// Its field names differ from FotoEmpleadoCpq: Estatus rather than Estado, a single
    /// FechaIngreso rather than FechaAlta and FechaReingreso, and SalarioDiario rather than Sd.
    /// </summary>
    public sealed class ExpedienteSinc
    {
        public int       Id             { get; set; }
        public string?   Codigo         { get; set; }
        public string?   Nombre         { get; set; }
        public string?   Curp           { get; set; }
        public string?   Rfc            { get; set; }
        public string?   Nss            { get; set; }
        public string?   Estatus        { get; set; }
        public DateTime? FechaIngreso   { get; set; }
        public DateTime? FechaBaja      { get; set; }
        public string?   Puesto         { get; set; }
        public string?   Departamento   { get; set; }
        public decimal?  SalarioDiario  { get; set; }
        public decimal?  Sdi            { get; set; }
        public string?   Periodicidad   { get; set; }

        /// <summary>
        /// Uses an ordinal, case-insensitive comparison, so an Estatus that differs from the
        /// nsj.dltz(12995) result only in letter case still counts as active.
        /// </summary>
        public bool Activo => string.Equals(Estatus, nsj.dltz(12995), StringComparison.OrdinalIgnoreCase);
    }

    public sealed partial class ConfigSincBritevex
    {
        /// <summary>
        /// Activa defaults to false, while the action switches below default to true.
        /// </summary>
        public bool Activa              { get; set; }
        public bool CrearAltas          { get; set; } = true;
        public bool PasarBajas          { get; set; } = true;
        public bool ActualizarDatos     { get; set; } = true;
        public bool AvisarSinCentro     { get; set; } = true;
        /// <summary>
        /// The default comes from nsh.dltr(18), converted with an explicit int cast.
        /// </summary>
        public int IntervaloMin         { get; set; } = (int)nsh.dltr(18);
        public bool Pausada             { get; set; }
        public string? MotivoPausa      { get; set; }
        public DateTime? UltimaRevision { get; set; }
        public string? UltimoError      { get; set; }
        public DateTime? ActivadaEn     { get; set; }
        // Compile-only: the config row's SELECT text is not in the source.
        public static string Columnas => "";
    }

    /// <summary>
    /// Alta is the first member and so the enum's default value: an AccionSinc created without
    /// setting Tipo has Tipo Alta.
    /// </summary>
    public enum TipoAccionSinc { Alta, Reingreso, Baja, Campo }

    /// <summary>
    /// All properties are init-only, so an action is fixed once its object initializer finishes.
    /// Campo, Antes, Despues and Valor have no default and stay null unless set.
    /// </summary>
    public sealed class AccionSinc
    {
        public SynoBex.Modulos.Personal.Modelos.TipoAccionSinc Tipo { get; init; }
        public string? Codigo { get; init; } = "";
        public int? ExpedienteId { get; init; }
        public string? Nombre { get; init; } = "";
        public EmpleadoNominaCpq? Empleado { get; init; }
        public string? Campo { get; init; }
        public string? Antes { get; init; }
        public string? Despues { get; init; }
        public object? Valor { get; init; }
        public DateTime? Fecha { get; init; }
        public bool Reactivar { get; init; }
        public string? Clave { get; init; }
        public string? Detalle { get; init; } = "";
    }

    public sealed class PlanSinc
    {
        /// <summary>
        /// Getter-only: the list can be filled and emptied but not replaced with another instance.
        /// </summary>
        public List<AccionSinc> Acciones { get; } = [];
        /// <summary>
        /// The ordinal comparer makes codes case-sensitive, so "A1" and "a1" are separate entries,
        /// and adding a code twice keeps only one copy.
        /// </summary>
        public HashSet<string> Retenidos { get; } = new(StringComparer.Ordinal);
        public string? Pausar { get; set; }
    }

    public sealed class SolicitudCambioFila
    {
        public int Id { get; set; }
        public int ExpedienteId { get; set; }
        public string Campo { get; set; } = "";
        public string? ValorAnterior { get; set; }
        /// <summary>
        /// Defaults to the result of nsj.dltz(9458) rather than null.
        /// </summary>
        public string? ValorNuevo { get; set; } = nsj.dltz(9458);
        public string? ComprobanteRuta { get; set; }
        public string? ComprobanteNombre { get; set; }
        public string? ComprobanteTipo { get; set; }
        public string? Origen { get; set; } = "";
        public string Estado { get; set; } = "";
        public string? Nota { get; set; }
        /// <summary>
        /// Non-nullable, so a row that never sets it holds DateTime.MinValue.
        /// </summary>
        public DateTime FechaAlta { get; set; }
        public string? ResueltoPor { get; set; }
        public DateTime? FechaResuelto { get; set; }
        public bool CapturarCpq { get; set; }
        public string? CapturadoPor { get; set; }
        public DateTime? FechaCapturado { get; set; }
        public int? DocumentoId { get; set; }
    }

    public sealed class EnlaceDatosFila
    {
        public int Id { get; set; }
        public int ExpedienteId { get; set; }
        public string Origen { get; set; } = "";
        /// <summary>
        /// Also non-nullable, so an unset Expira is DateTime.MinValue.
        /// </summary>
        public DateTime Expira { get; set; }
        public string? Estatus { get; set; }
        public string? NombreCompleto { get; set; }
        public string? Nombre { get; set; }
        public string? Telefono { get; set; }
        public string? Correo { get; set; }
        public string? Codigo { get; set; }
    }

    public sealed class ContactoEmergencia
    {
        /// <summary>
        /// Nombre and Telefono start as empty strings, while Parentesco and FechaModificacion start
        /// as null.
        /// </summary>
        public string Nombre { get; set; } = "";
        public string? Parentesco { get; set; }
        public string Telefono { get; set; } = "";
        public DateTime? FechaModificacion { get; set; }
    }

    /// <summary>
    /// Every field is a nullable string, so any value that was never set stays null.
    /// </summary>
    public sealed class DatosCpq
    {
        public string? Direccion { get; set; }
        public string? Poblacion { get; set; }
        public string? Estado { get; set; }
        public string? CodigoPostal { get; set; }
        public string? Banco { get; set; }
        public string? Clabe { get; set; }
        public string? Cuenta { get; set; }
    }
}
