/*
 * The statement pieces ConfiguracionCrmService reads, written from its callers. Table names, column
 * lists and orders are those the older copy's own SQL uses (Services/Crm/Configuracion) and the
 * quotations' approval check (ECRMP_AprobacionesReglas). Statements whose text is not in the source
 * (stage insert/update with key and SLA, stage delete, the rule columns and writes) are compile-only
 * stand-ins answering "", so those writes and the rule list do not run here.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Configuracion;

public partial class ConfiguracionCrmService
{
    private const string TABLA_ETAPA = "ECRMP_Etapas";
    private const string COLS_ETAPA = "IdEtapa, Nombre, Probabilidad, Orden, EsGanada, EsPerdida, ColorHex, Activo";
    private const string EtapaActiva = " WHERE Activo = 1";
    private const string ORDER_ETAPAS = "Orden, Nombre";
    private const string COL_ETAPA_CLAVE = "";
    private const string InsertarEtapaSql = "";
    private const string ActualizarEtapaSql = "";
    private const string ELIMINAR_ETAPA = "";

    private const string TABLA_MOTIVO = "ECRMP_MotivosCierre";
    private const string COLS_MOTIVO = "IdMotivo, Nombre, Tipo, Descripcion, Activo";
    private const string condicionTipo = "Tipo = @tipo";
    private const string INSERTAR_MOTIVO = "INSERT INTO ECRMP_MotivosCierre (Nombre, Tipo, Descripcion, Activo) OUTPUT INSERTED.IdMotivo VALUES (@Nombre, @Tipo, @Descripcion, @Activo)";
    private const string UPDATE_MOTIVO = "UPDATE ECRMP_MotivosCierre SET Nombre = @Nombre, Tipo = @Tipo, Descripcion = @Descripcion, Activo = @Activo WHERE IdMotivo = @IdMotivo";
    private const string DELETE_MOTIVO = "UPDATE ECRMP_MotivosCierre SET Activo = 0 WHERE IdMotivo = @id";

    private const string TABLA_PLANTILLA = "ECRMP_PlantillasActividad";
    private const string COLS_PLANTILLA = "IdPlantilla, Nombre, Tipo, AsuntoSugerido, NotasSugeridas, DiasOffset, DuracionMinutos, Activo";
    private const string ORDER_PLANTILLA = "Tipo, Nombre";
    private const string INSERTAR_PLANTILLA = "INSERT INTO ECRMP_PlantillasActividad (Nombre, Tipo, AsuntoSugerido, NotasSugeridas, DiasOffset, DuracionMinutos, Activo) OUTPUT INSERTED.IdPlantilla VALUES (@Nombre, @Tipo, @AsuntoSugerido, @NotasSugeridas, @DiasOffset, @DuracionMinutos, @Activo)";
    private const string UPDATE_PLANTILLA = "UPDATE ECRMP_PlantillasActividad SET Nombre = @Nombre, Tipo = @Tipo, AsuntoSugerido = @AsuntoSugerido, NotasSugeridas = @NotasSugeridas, DiasOffset = @DiasOffset, DuracionMinutos = @DuracionMinutos, Activo = @Activo WHERE IdPlantilla = @IdPlantilla";
    private const string DELETE_PLANTILLA = "UPDATE ECRMP_PlantillasActividad SET Activo = 0 WHERE IdPlantilla = @id";

    private const string TABLA_REGLA = "ECRMP_AprobacionesReglas";
    private const string COLS_REGLA = "";
    private const string ORDER_REGLA = "";
    private const string INSERTAR_REGLA = "";
    private const string UPDATE_REGLA = "";
    private const string DELETE_REGLA = "";
}
