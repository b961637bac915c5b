/*
 * Plain property bags that carry freight-waybill data between storage and the code that builds the
 * waybill: vehicle and coverage details, source-document headers and lines, product lookups,
 * postal-code place names and saved settings. No class has behavior of its own, so which
 * properties are filled depends entirely on the code that creates or maps them. Classes whose
 * strings default to "" never start with null text, while the others leave strings null until
 * assigned.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

/// <summary>
/// Holds a vehicle, its permit, three insurer-and-policy pairs and up to two trailers, each trailer
/// stored as a separate type and plate; every string starts as "", so an unset value reads as empty
/// rather than null.
/// </summary>
public class CpAutoRow
{
    public string PermSCT { get; set; } = "";

    public string NumPermisoSCT { get; set; } = "";

    public string ConfigVehicular { get; set; } = "";

    public string PlacaVM { get; set; } = "";

    public string AnioModeloVM { get; set; } = "";

    /// <summary>
    /// Weight and premium are double here and in CpDocItemRow, while CpPartidaRow and CpOrigItemRow
    /// hold quantities and prices as decimal, so values moved between them need an explicit
    /// conversion.
    /// </summary>
    public double PesoBrutoVehicular { get; set; }

    public string AseguraRespCivil { get; set; } = "";

    public string PolizaRespCivil { get; set; } = "";

    public double PrimaSeguro { get; set; }

    public string AseguraMedAmbiente { get; set; } = "";

    public string PolizaMedAmbiente { get; set; } = "";

    public string AseguraCarga { get; set; } = "";

    public string PolizaCarga { get; set; } = "";

    public string Rem1Tipo { get; set; } = "";

    public string Rem1Placa { get; set; } = "";

    public string Rem2Tipo { get; set; } = "";

    public string Rem2Placa { get; set; } = "";
}

// Item (partida) del documento origen.
public sealed class CpDocItemRow
{
    public long Id { get; set; }

    public double Cantidad { get; set; }

    /// <summary>
    /// Strings in this class have no initializer and stay null until assigned, unlike CpAutoRow.
    /// </summary>
    public string Descripcion { get; set; }

    public double Total { get; set; }

    public string ClaveProdServ { get; set; }

    public string ClaveUnidad { get; set; }

    public string Unidad { get; set; }

    public double PesoUnitario { get; set; }

    public bool EsServicio { get; set; }

    public string MaterialPeligroso { get; set; }

    public string CveMaterialPeligroso { get; set; }

    public string Embalaje { get; set; }
}

public sealed class CpDocHeadRow
{
    public long DocumentId { get; set; }

    public string Modulo { get; set; }

    public string Serie { get; set; }

    public string Folio { get; set; }

    public string Cliente { get; set; }

    public string Moneda { get; set; }
}

public sealed class CpProdRow
{
    public long ProductId { get; set; }

    public string Clave { get; set; }

    public string Nombre { get; set; }

    public string ClaveProdServ { get; set; }
}

public sealed class CpPartidaRow
{
    public long ProductId { get; set; }

    public decimal Cantidad { get; set; }

    public string Descripcion { get; set; }

    public decimal Precio { get; set; }
}

public sealed class CpSrcDocRow
{
    public long DocumentId { get; set; }

    public long BusinessEntityId { get; set; }

    public string Folio { get; set; }

    public long CpCartaPorteId { get; set; }

    public string? Ruta { get; set; }

    public string? Moneda { get; set; }

    public long ClienteBeid => BusinessEntityId;
}

public sealed class CpOrigRow
{
    public long DocumentId { get; set; }

    public int ModuleId { get; set; }

    public long BusinessEntityId { get; set; }

    public string Folio { get; set; }

    public string Uuid { get; set; }

    public int CfdStatus { get; set; }

    public int CancelStatus { get; set; }

    /// <summary>
    /// Cancelado is a bool kept beside the numeric CancelStatus and CfdStatus; nothing in this
    /// class keeps them consistent with each other.
    /// </summary>
    public bool Cancelado { get; set; }

    public string MetodoPago { get; set; }

    public string FormaPago { get; set; }

    public string Uso { get; set; }

    public int Transportes { get; set; }
}

public sealed class CpOrigItemRow
{
    public long ProductId { get; set; }

    public decimal Cantidad { get; set; }

    public decimal Precio { get; set; }

    public string Descripcion { get; set; }

    public int TaxTypeId { get; set; }

    /// <summary>
    /// Stored as decimal like Cantidad and Precio; nothing here limits its range.
    /// </summary>
    public decimal DescuentoFrac { get; set; }
}

public sealed class CpUbicRowDb
{
    public long Id { get; set; }

    public long AddressDetailId { get; set; }
}

/// <summary>
/// Holds only place names, while CpCpRow adds state and municipality codes and CpSatCodigoPostal
/// adds the postal code and colonia.
/// </summary>
public sealed class CpNombresCpRow
{
    public string Estado { get; set; } = "";

    public string Municipio { get; set; } = "";

    public string Colonia { get; set; } = "";
}

public sealed class CpCpRow
{
    public string Estado { get; set; } = "";

    public string EstadoCode { get; set; } = "";

    public string Municipio { get; set; } = "";

    public string MunicipioCode { get; set; } = "";
}

public sealed class CpSatProducto
{
    /// <summary>
    /// Clave is a long here but a string in CpProdRow and CpSatCombo, so the same name carries
    /// different types across these classes.
    /// </summary>
    public long Clave { get; set; }

    public bool CartaPorte { get; set; }
}

public sealed class CpSatCombo
{
    public string Grupo { get; set; } = "";

    public string Clave { get; set; } = "";
}

public sealed class CpSatCodigoPostal
{
    public string Cp { get; set; } = "";

    public string Estado { get; set; } = "";

    public string Municipio { get; set; } = "";

    public string Colonia { get; set; } = "";
}

// Ubicación guardada del documento de Carta Porte.
public sealed class CpSatUbicacionGuardada
{
    public string Tipo { get; set; } = "";

    public string Rfc { get; set; } = "";

    public string Cp { get; set; } = "";

    public string Estado { get; set; } = "";

    public string Municipio { get; set; } = "";

    public string Colonia { get; set; } = "";

    public string Pais { get; set; } = "";
}

// Datos generales guardados del documento de Carta Porte.
public sealed class CpSatCabeceraGuardada
{
    public long TransportId { get; set; }

    public bool Intl { get; set; }

    public string UnidadPeso { get; set; } = "";
}

// Autotransporte guardado del documento de Carta Porte.
public sealed class CpSatAutotransporteGuardado
{
    public string PermSCT { get; set; } = "";

    public string ConfigVehicular { get; set; } = "";

    /// <summary>
    /// Each trailer is a single string here, whereas CpAutoRow splits each trailer into a type and
    /// a plate.
    /// </summary>
    public string Rem1 { get; set; } = "";

    public string Rem2 { get; set; } = "";
}
