/*
 * Data shapes without logic: an immutable product record, a mutable snapshot of most of its
 * values, and a type-and-service pair.
 */
#nullable enable
namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>
/// As a positional record, equality compares all seventeen values, and changed copies come from
/// with-expressions.
/// </summary>
public sealed record ProductoGeneralValores(
	string ProductName,
	string ProductKey,
	string ProductDescription,
	string BarCode,
	string Category1,
	string Category2,
	string Category3,
	string Category4,
	long ProductTypeID,
	bool ProductIsService,
	bool AvailableForSale,
	bool CanSaleNegative,
	string ClaveProdServ,
	string ClaveUnidad,
	string Unit,
	string SKUCode,
	string GTIN);

/// <summary>
/// Unlike the record, it has no description or service flag, and its strings may be null.
/// </summary>
public sealed class ProductoGeneralPrevio
{
	public string? ProductName { get; set; }
	public string? ProductKey { get; set; }
	public string? BarCode { get; set; }
	public string? Category1 { get; set; }
	public string? Category2 { get; set; }
	public string? Category3 { get; set; }
	public string? Category4 { get; set; }
	public long ProductTypeID { get; set; }
	public bool AvailableForSale { get; set; }
	public bool CanSaleNegative { get; set; }
	public string? ClaveProdServ { get; set; }
	public string? ClaveUnidad { get; set; }
	public string? Unit { get; set; }
	public string? SKUCode { get; set; }
	public string? GTIN { get; set; }
}

/// <summary>
/// Value equality compares both Tipo and EsServ.
/// </summary>
public sealed record ProductoTipoActual(long Tipo, bool EsServ);
