/*
 * Holds integer codes for accounting policies: DefinicionesPoliza gives a definition id per
 * document kind, and TiposPolizaNativo gives the native policy type codes 1 to 8. Because these
 * are consts, their values are compiled into callers.
 */
namespace EnlaceComercialPro.Services.Contabilidad;

/// <summary>
/// Definiciones de póliza por tipo de documento.
/// </summary>
public static class DefinicionesPoliza
{
    /// <summary>
    /// The values 7 and 8 also appear in TiposPolizaNativo, so which class a code comes from
    /// matters.
    /// </summary>
    public const int VentaDiarioV          = 31;
    public const int CancelacionVenta      = 34;
    public const int CobroCliente          = 17;
    public const int PagoProveedor         = 18;
    public const int NotaCreditoCliente    = 3;
    public const int CancelacionNotaCredito= 4;
    public const int Compra                = 7;
    public const int Gasto                 = 8;
    public const int DevolucionCliente     = 28;
    public const int CFDIGlobal            = 30;
}

/// <summary>Tipos de póliza nativo.</summary>
public static class TiposPolizaNativo
{
    public const int Ingresos = 1;
    public const int Egresos = 2;
    public const int Diario = 3;
    public const int Orden = 4;
    public const int Estadisticas = 5;
    public const int DiarioG = 6;
    public const int DiarioV = 7;
    public const int DiarioC = 8;
}
