/*
 * Request and response shapes for quote negotiation. They cover quote versions, discount approval
 * rules, approving a quote, merging quotes into one target, and public quote links.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class VersionCotizacionDto
{
    public int IdCotizacion { get; set; }
    /// <summary>
    /// Nullable, so a version need not point to a parent quote.
    /// </summary>
    public int? IdCotizacionPadre { get; set; }
    public int Version { get; set; }
    public DateTime FechaCreacion { get; set; }
    public string Estatus { get; set; } = "";
    public decimal ImporteTotal { get; set; }
    public string? CreadoPor { get; set; }
    public bool RequiereAprobacion { get; set; }
    public string? AprobadaPor { get; set; }
    public decimal? DescuentoPorcentaje { get; set; }
}

public class CrearVersionReq
{
    public string? Razon { get; set; }
    public decimal? NuevoDescuentoPorcentaje { get; set; }
}

public class AprobacionReglaDto
{
    public int IdRegla { get; set; }
    public string Nombre { get; set; } = "";
    /// <summary>
    /// Amount bounds and the discount threshold are nullable, so a rule may leave any of them
    /// unset.
    /// </summary>
    public decimal? MontoMin { get; set; }
    public decimal? MontoMax { get; set; }
    public decimal? DescuentoMin { get; set; }
    public string AprobadorUsuario { get; set; } = "";
    public bool Activa { get; set; } = true;
    /// <summary>
    /// New rules default to order 100 and start active.
    /// </summary>
    public int Orden { get; set; } = 100;
}

public class AprobarCotizacionReq
{
    public string? Comentario { get; set; }
}

public class UnificarCotizacionesReq
{
    public int IdCotizacionDestino { get; set; }
    /// <summary>
    /// Starts as an empty list, so it is never null on a fresh request.
    /// </summary>
    public List<int> IdsOrigen { get; set; } = new();
    public string? Razon { get; set; }
}

public class LinkPublicoCotizacionDto
{
    public string HashUnico { get; set; } = "";
    public string UrlPublica { get; set; } = "";
    /// <summary>
    /// Null means no expiry was set.
    /// </summary>
    public DateTime? ExpiraEn { get; set; }
}
