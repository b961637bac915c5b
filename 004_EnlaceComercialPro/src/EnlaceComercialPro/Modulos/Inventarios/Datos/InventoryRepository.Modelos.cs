/*
 * Helpers and data shapes for the inventory repository. A private method runs a scalar query with
 * a resource name and a millisecond timeout and returns its integer result unchanged. Another
 * reads one status row and turns it into a three-way answer. The sealed classes that follow are
 * plain property bags with defaults. They carry results and requests for count injection,
 * adjustment previews, bridged adjustments, applying an inventory and cancelling counts.
 */
using Microsoft.Data.SqlClient;
using System.Data;
using Dapper;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Implementación del repositorio de inventarios: Entradas y Salidas.
/// </summary>
public partial class InventoryRepository : IInventoryRepository
{
    /// <summary>
    /// The raw integer goes back to the caller, who must read its meaning. Passing tran lets the
    /// query join the caller's open transaction instead of running outside it.
    /// </summary>
    private async Task<int> AdquirirBloqueoAplicacionAsync(SqlConnection db, string recurso, int timeoutMs, IDbTransaction? tran)
    {
        return await Dapper.SqlMapper.ExecuteScalarAsync<int>(db, nsj.dltz(23921), new
        {
            res = recurso,
            t = timeoutMs
        }, tran);
    }

    /// <summary>true=instalado+vigente; false=instalado no vigente; null=no hay ajuste de inventario.</summary>
    private async Task<bool?> ObtenerEstadoAjusteInventarioAsync(SqlConnection db, IDbTransaction? tran)
    {
        // QueryFirstOrDefaultAsync gives null when no row comes back. If several rows match, only
        // the first one is used.
        BloqueoEstadoRow estado = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<BloqueoEstadoRow>(db, nsj.dltz(23922), new
        {
            marca = nsj.dltz(23923)
        }, tran);

        // A missing row and Instalado = 0 both give null, even when Vigente is 1. For example,
        // Instalado 0 with Vigente 1 returns null, not true.
        if (estado == null || estado.Instalado == 0)
            return null;

        // Only Vigente = 1 counts as valid, so 0 or any other value such as 2 gives false.
        return estado.Vigente == 1;
    }
}

/// <summary>
/// The counter starts at zero and every list starts empty, so callers can Add without null checks.
/// Message has no initializer, so it is null until someone sets it.
/// </summary>
public sealed class ResultadoInyeccionConteo
{
    public bool Success { get; set; }
    public string Message { get; set; }
    public int Insertados { get; set; } = 0;
    public bool Duplicado { get; set; } = false;
    public string Modo { get; set; } = nsj.dltz(23853);
    public List<string> NoEncontrados { get; set; } = new List<string>();
    public List<string> NoInventariables { get; set; } = new List<string>();
    public List<string> ConLote { get; set; } = new List<string>();
    public List<string> Ambiguos { get; set; } = new List<string>();
}


/// <summary>
/// Codigo and Nombre default to empty strings, while all numeric fields start at zero.
/// </summary>
public sealed class PreviewAjusteItem
{
    public int ProductId { get; set; }
    public string Codigo { get; set; } = "";
    public string Nombre { get; set; } = "";
    public decimal Contado { get; set; }
    public decimal Sistema { get; set; }
    public decimal Diferencia { get; set; }
    public decimal CostoUnit { get; set; }
    public decimal Valor { get; set; }
    public bool CostoEstimado { get; set; }
}

/// <summary>
/// Success starts as true and Items as an empty list, so a new preview counts as a success with no
/// rows until it is filled.
/// </summary>
public sealed class PreviewAjusteInventario
{
    public bool Success { get; set; } = true;
    public int DocumentId { get; set; }
    public int DepotId { get; set; }
    public List<PreviewAjusteItem> Items { get; set; } = new();
    public decimal TotalEntradasQty { get; set; }
    public decimal TotalSalidasQty { get; set; }
    public decimal ValorEntradas { get; set; }
    public decimal ValorSalidas { get; set; }
    public decimal ValorNeto { get; set; }
    public decimal ValorAbsoluto { get; set; }
    public bool RequiereAutorizacion { get; set; }
    public decimal Umbral { get; set; }
    public bool CostoEstimado { get; set; }
    public bool PuedeAutorizar { get; set; }
}

/// <summary>
/// The Titulo, Motivo and Usuario strings are nullable but start empty. Items starts as an empty
/// list.
/// </summary>
public sealed class AjusteBridgeRequest
{
    public int DepotId { get; set; }
    public string Tipo { get; set; } = nsj.dltz(20230);
    public List<AjusteBridgeItem> Items { get; set; } = new();
    public string? Titulo { get; set; } = "";
    public string? Motivo { get; set; } = "";
    public string? Usuario { get; set; } = "";
    public int ReferenciaTomaId { get; set; }
}

public sealed class AjusteBridgeItem
{
    public int ProductId { get; set; }
    public decimal Cantidad { get; set; }
}

/// <summary>
/// Folio has no initializer and stays null until it is assigned. DocumentId is a long here, while
/// the preview uses an int.
/// </summary>
public sealed class AjusteBridgeResult
{
    public bool Success { get; set; }
    public long DocumentId { get; set; }
    public string Folio { get; set; }
    public string? Mensaje { get; set; }
    public decimal? CostoTotal { get; set; }
}

public sealed class AplicarInventarioParams
{
    public int SucursalId { get; set; }
    public string Usuario { get; set; } = "";
    public string Motivo { get; set; } = "";
    /// <summary>Documento de preview a confirmar (0 = sin confirmación).</summary>
    public int DocumentIdEsperado { get; set; }
    /// <summary>True cuando el usuario acredita PermitirInventariosSinTomaFisica.</summary>
    public bool PuedeAutorizarSobreUmbral { get; set; }
}

/// <summary>
/// Success defaults to true, and both folios start as empty strings. The document ids are long,
/// while the totals are int.
/// </summary>
public sealed class ResultadoAplicarInventario
{
    public bool Success { get; set; } = true;
    public int TomaId { get; set; }
    public long EntradaDocId { get; set; }
    public long SalidaDocId { get; set; }
    public string EntradaFolio { get; set; } = "";
    public string SalidaFolio { get; set; } = "";
    public int TotalEntradas { get; set; }
    public int TotalSalidas { get; set; }
    public int SinCambio { get; set; }
    public decimal ValorEntradas { get; set; }
    public decimal ValorSalidas { get; set; }
    public decimal ValorNeto { get; set; }
    /// <summary>Costo total del ajuste espejo (entrada); null si precio=0.</summary>
    public decimal? CostoTotalEntrada { get; set; }
    /// <summary>Costo total del ajuste espejo (salida); null si precio=0.</summary>
    public decimal? CostoTotalSalida { get; set; }
}

/// <summary>
/// Both counters start at zero when no value is assigned.
/// </summary>
public sealed class ResultadoCancelarToma
{
    public int TomasCanceladas { get; set; }
    public int PartidasDescartadas { get; set; }
}
