/*
 * Declares the JSON request bodies for the recetario API under api/recetario, nested in a partial
 * controller whose every action requires the Interno policy and the ComprasFlujo.Recetario
 * permission. The shapes cover ingredients with purchase units, unit equivalences, supplier
 * quotes, plant managers, menus by day and meal time, menu duplication, shopping-list generation,
 * recipes with ingredient lines, and activation toggles. Nullable properties bind as null when a
 * body omits them, while plain numbers and bools fall back to zero or false.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services.Productos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

/// <summary>Recetario: recetas base por planta (categoría + sub-receta + insumos), plantilla y escandallo.</summary>
public partial class RecetarioController : ControllerBase
{
    /// <summary>
    /// The three meal-time names, breakfast, lunch and dinner, in that order; MenuDetReq.Tiempo is
    /// a plain string, so this type does not tie it to the list.
    /// </summary>
    static readonly string[] Tiempos = { "Desayuno", "Comida", "Cena" };
    #region DTOs
    /// <summary>
    /// Dia, RecetaId and Porciones are not nullable, so an omitted field binds as 0.
    /// </summary>
    public sealed class MenuDetReq { public int Dia { get; set; } public string? Tiempo { get; set; } public int RecetaId { get; set; } public int Porciones { get; set; } }
    public sealed class MenuReq
    {
        public int? MenuId { get; set; }
        public string? Nombre { get; set; }
        public int IdPlanta { get; set; }
        public DateTime? FechaInicio { get; set; }
        /// <summary>
        /// Seven days applies only when the field is absent; an explicit 0 stays 0.
        /// </summary>
        public int Dias { get; set; } = 7;
        public int Comensales { get; set; }
        public decimal? PrecioVenta { get; set; }
        public string? Notas { get; set; }
        public List<MenuDetReq>? Detalle { get; set; }
    }
    public sealed class DuplicarReq { public DateTime? FechaInicio { get; set; } public string? Nombre { get; set; }
        public DateTime? FechaFin { get; set; } public int? Comensales { get; set; } public int? Dias { get; set; } public string? Observacion { get; set; } }
    public sealed class LineaReq { public int InsumoId { get; set; } public decimal Cantidad { get; set; } public string? Unidad { get; set; } }
    public sealed class ActivoReq { public bool Activo { get; set; } }
    #endregion
}
