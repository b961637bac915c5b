/*
 * Outcome codes for an expense captured in the driver app, pinned to explicit values 0 through 6.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

/// <summary>Resultado de la captura de un gasto desde la app del chofer.</summary>
public enum EstadoGastoApp
{
    Listo = 0,
    Repetido = 1,
    ViajeAjeno = 2,
    NoEditable = 3,
    UnidadNoExiste = 4,
    ComprobanteRechazado = 5,
    ViajeCerrado = 6,
}
