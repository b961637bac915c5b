namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// The rule types PipelineController's rule editor names, written from its callers: each is one of
/// the types the scoring engine reads (TiposSoportados), grouped by the parameter the editor checks
/// (an amount, a number of days, activities, origins, a stage).
/// </summary>
public partial class LeadScoringService
{
    public const string MONTO_MIN = "INCREMENTO_MENSUAL";
    public const string MONTO_MIN_ALIAS = "EMPRESA_GRANDE";
    public const string MONTO_ALIAS = "EMPRESA_RECURRENTE";
    public const string DIAS_SIN_ACTIVIDAD = "DIAS_INACTIVO_ALTO";
    public const string DIAS_SIN_ACTIVIDAD_ALIAS = "EMPRESA_SERVICIO";
    public const string ACTIVIDAD_PENDIENTE = "ACTIVIDADES_RECIENTES";
    public const string ORIGEN_IN = "ORIGEN_LEAD";
    public const string ESTATUS_IN = "ETAPA";
}
