namespace EnlaceComercialPro.Modulos.Compras.Modelos;

/// <summary>Cuerpo de POST api/compras-flujo/buscar-xml-sat (pieza CfdisPendientes).</summary>
public sealed class BuscarXmlSatRequest
{
    public string? UuidFiscal { get; set; }
}
