/*
 * Models follow-up sequences: a sequence summary with its step and active-enrollment counts, the
 * ordered steps, prospect enrollments with progress and state, a request to enroll a prospect, and
 * a slim prospect view.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class CadenciaDto
{
    public int      IdCadencia      { get; set; }
    public string   Nombre          { get; set; } = "";
    public string?  Descripcion     { get; set; }
    public string   Tipo            { get; set; } = "COMERCIAL";
    public bool     Activa          { get; set; } = true;
    /// <summary>
    /// These counts are plain integers set by whoever fills the object, and they are zero when not
    /// set.
    /// </summary>
    public int      PasosCount      { get; set; }
    public int      InscritosActivos { get; set; }
}

public class CadenciaPasoDto
{
    public int      IdPaso          { get; set; }
    public int      IdCadencia      { get; set; }
    /// <summary>
    /// Orden starts at 1 and DiasOffset at 0, so a new step defaults to the first position with a
    /// zero day offset.
    /// </summary>
    public int      Orden           { get; set; } = 1;
    public int      DiasOffset      { get; set; }
    public string   TipoAccion      { get; set; } = "LLAMADA";
    public string?  Asunto          { get; set; }
    public string?  Cuerpo          { get; set; }
}

public class CadenciaInscripcionDto
{
    public int      IdInscripcion     { get; set; }
    public int      IdCadencia        { get; set; }
    public string?  CadenciaNombre    { get; set; }
    public int      IdProspecto       { get; set; }
    public string?  ProspectoNombre   { get; set; }
    public string?  ProspectoEmpresa  { get; set; }
    public DateTime FechaInicio       { get; set; }
    /// <summary>
    /// FechaFin stays null until an end date is set, while Estado defaults to ACTIVA and
    /// UltimoPasoEjecutado to 0.
    /// </summary>
    public DateTime? FechaFin         { get; set; }
    public string   Estado            { get; set; } = "ACTIVA";
    public int      UltimoPasoEjecutado { get; set; }
}

/// <summary>
/// DTO request para inscribir un prospecto a una cadencia.
/// </summary>
public class InscribirCadenciaReq
{
    public int IdCadencia   { get; set; }
    public int IdProspecto  { get; set; }
}

public class CadenciaProspectoLite
{
    public int    IdProspecto { get; set; }
    public string Nombre      { get; set; } = "";
    public string? Empresa    { get; set; }
    public string? Correo     { get; set; }
}
