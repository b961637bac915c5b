/*
 * Holds plain mutable rows for shipment complement data: a header, a shared address shape,
 * locations and transport figures that inherit it, and goods lines. String fields start empty
 * rather than null, and several fields carry defaults.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public class CpCabeceraRow
{
    public long DocumentID { get; set; }
    public string UnidadPeso { get; set; } = "";
    public string Folio { get; set; } = "";
    public bool Intl { get; set; }
    public double Dist { get; set; }
}

public class CpDomRow
{
    public string Cp { get; set; } = "";
    public string EstadoCode { get; set; } = "";
    public string MunicipioCode { get; set; } = "";
    public string ColoniaCode { get; set; } = "";
    public string LocalidadCode { get; set; } = "";
    public string Calle { get; set; } = "";
    public string NumeroExterior { get; set; } = "";
    public string NumeroInterior { get; set; } = "";
    /// <summary>
    /// Defaults to "MEX", and both location and figure rows inherit this default.
    /// </summary>
    public string Pais { get; set; } = "MEX";
}

/// <summary>
/// Inherits every address field, so each location row carries its own full address.
/// </summary>
public class CpUbicRow : CpDomRow
{
    public string TipoUbicacion { get; set; } = "";
    public string Rfc { get; set; } = "";
    public string Nombre { get; set; } = "";
    /// <summary>
    /// Kept as text; nothing here parses or checks the date.
    /// </summary>
    public string Fecha { get; set; } = "";
    public double Distancia { get; set; }
}

public class CpFigRow : CpDomRow
{
    /// <summary>
    /// Starts as "01" unless the value is set.
    /// </summary>
    public string TipoFigura { get; set; } = "01";
    public string Rfc { get; set; } = "";
    public string NumLicencia { get; set; } = "";
    public string Nombre { get; set; } = "";
}

public class CpMercRow
{
    public string Bienes { get; set; } = "";
    public string Unidad { get; set; } = "";
    public string Descr { get; set; } = "";
    public double Cant { get; set; }
    public double Peso { get; set; }
    public double Valor { get; set; }
    /// <summary>
    /// Defaults to "MXN" when the value is not set.
    /// </summary>
    public string Moneda { get; set; } = "MXN";
    public string MaterialPeligroso { get; set; } = "";
    public string CveMaterialPeligroso { get; set; } = "";
    public string Embalaje { get; set; } = "";
}
