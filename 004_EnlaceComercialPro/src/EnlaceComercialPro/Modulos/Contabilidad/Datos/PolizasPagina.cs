using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Contabilidad.Datos;

/// <summary>
/// Resultado tipado de una página del listado de pólizas contables:
/// nombres de columna, filas, total de registros y orden aplicado.
/// </summary>
public sealed record PolizasPagina(
    List<string> Columnas,
    List<object> Filas,
    int Total,
    string OrderCol,
    string OrderDir);

/// <summary>
/// Detalle tipado de una póliza: estado de la consulta, cabecera y
/// renglones (movimientos).
/// </summary>
public sealed record PolizaDetalle(
    PolizaDetalleEstado Estado,
    IDictionary<string, object>? Cabecera,
    List<IDictionary<string, object>> Movimientos);
