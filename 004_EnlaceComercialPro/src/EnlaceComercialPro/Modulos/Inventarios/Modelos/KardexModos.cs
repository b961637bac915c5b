/*
 * Result records: a warehouse resolution whose status code gates further work, and movement rows
 * carried with two text notes.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// Resultado de resolver el almacén del Kardex. Solo se permite continuar
/// cuando <see cref="Estado"/> es 0.
/// </summary>
public sealed record ResolucionAlmacenKardex(
    long? Almacen,
    int Estado,
    string Mensaje)
{
    /// <summary>
    /// Any nonzero Estado blocks continuing, whatever Almacen holds.
    /// </summary>
    public bool Permitido => Estado == 0;
}

/// <summary>
/// Movimientos del Kardex: filas y advertencias de rangos.
/// </summary>
public sealed record MovimientosKardex(
    List<KardexMovimientoDto> Filas,
    bool RangoDefault,
    bool Truncado);
