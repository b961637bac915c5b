namespace EnlaceComercialPro.Modulos.Ventas.Datos;

/// <summary>
/// Total de un pedido (detalle): <b>cantidad × precio</b> menos el descuento por partida
/// (sólo si está entre 0 y 100 %). Sin impuestos ni deducciones.
/// </summary>
public static class PedidoImporteSql
{
    /// <summary>Expresión inline Total del pedido — alias <c>p</c>.</summary>
    public const string Expr = Agregado;

    /// <summary>Recalcula dbo.ECP_Pedidos.Total desde DetalleJSON.</summary>
    public const string Recalcular = "UPDATE p SET Total = " + Agregado +
        " FROM dbo.ECP_Pedidos p WHERE p.IdPedido = @id";

    // Subconsulta que suma las partidas de DetalleJSON (objeto con "items" o arreglo directo).
    private const string Agregado =
        "\n  (SELECT CAST(ISNULL(SUM(COALESCE(j.Cantidad, j.cantidad, 0) * COALESCE(j.PrecioUnitario, j.precioUnitario, 0)" +
        "\n              * (1 - CASE WHEN COALESCE(j.Descuento, j.descuento, 0) BETWEEN 0 AND 100 THEN COALESCE(j.Descuento, j.descuento, 0) ELSE 0 END / 100.0)), 0) AS decimal(18,2))" +
        "\n     FROM (SELECT x.[value] AS it FROM OPENJSON(CASE WHEN ISJSON(p.DetalleJSON) = 1 AND LEFT(LTRIM(p.DetalleJSON), 1) = '{' THEN p.DetalleJSON END, '$.items') x" +
        "\n           UNION ALL" +
        "\n           SELECT y.[value] FROM OPENJSON(CASE WHEN ISJSON(p.DetalleJSON) = 1 AND LEFT(LTRIM(p.DetalleJSON), 1) = '[' THEN p.DetalleJSON END) y) a" +
        "\n     CROSS APPLY OPENJSON(a.it) WITH (Cantidad float '$.Cantidad', cantidad float '$.cantidad', PrecioUnitario float '$.PrecioUnitario', precioUnitario float '$.precioUnitario'," +
        "\n                                      Descuento float '$.Descuento', descuento float '$.descuento') j)";
}
