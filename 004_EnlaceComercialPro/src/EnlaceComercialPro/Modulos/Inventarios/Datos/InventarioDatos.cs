/*
 * Defines the exception the inventory layer raises when a business rule fails, and the row shape
 * for one product's stock in one warehouse. The exception carries an install-needed flag, an
 * optional code and an optional payload. Each item holds quantities, a base price and price tiers
 * stored as raw JSON text.
 */
using System.Text.Json;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

public sealed class InventarioNegocioException : Exception
{
    public bool NecesitaInstalar { get; }
    public string? Codigo { get; }
    public object? Datos { get; }

    /// <summary>
    /// The extra arguments are optional, so a message alone builds an error whose flag is false and
    /// whose code and data are null.
    /// </summary>
    public InventarioNegocioException(string message, bool necesitaInstalar = false, string? codigo = null, object? datos = null) : base(message)
    {
        NecesitaInstalar = necesitaInstalar;
        Codigo = codigo;
        Datos = datos;
    }
}

public sealed class InventarioGlobalItem
{
    public int ProductID { get; set; }
    /// <summary>
    /// Codigo and Nombre start as empty strings, so a new item does not hold null in either.
    /// </summary>
    public string Codigo { get; set; } = "";
    public string? CodigoBarras { get; set; }
    public string Nombre { get; set; } = "";
    public long? DepotID { get; set; }
    public double Existencia { get; set; }
    public double Disponible { get; set; }
    public double PorEntregar { get; set; }
    public double PorRecibir { get; set; }
    public double EnTransito { get; set; }
    public double PrecioBase { get; set; }
    public int SalePriceTypeID { get; set; }
    /// <summary>
    /// The tiers stay as unparsed JSON text, and nothing in this class reads or checks them.
    /// </summary>
    public string? EscalasJson { get; set; }
    public double QtyMinimum { get; set; }
    public double QtyMax { get; set; }
}
