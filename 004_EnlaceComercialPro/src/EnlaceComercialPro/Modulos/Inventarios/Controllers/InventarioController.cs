/*
 * Request bodies used by the inventory endpoints sit beside the branch check they rely on.
 * ObtenerAsync returns null for administrative roles. Otherwise it reads a numeric user id claim,
 * loads that user's branch ids for the current connection string and caches them.
 * EsAutorizadaAsync reduces that result to a yes/no answer for one branch.
 */
namespace EnlaceComercialPro.Modulos.Inventarios.Controllers {
  using System;
  using System.Collections.Generic;
  using System.Security.Claims;
  using System.Threading.Tasks;
  using EnlaceComercialPro.Modulos.Inventarios.Modelos;
  using EnlaceComercialPro.Services;
  using Microsoft.Extensions.Caching.Memory;
  public sealed class ToggleTriggerRequest {
    public string Action { get; set; } = default!;
    public bool? Activar { get; set; }
    public int SucursalId { get; set; }
    public string? Motivo { get; set; }
  }

  // Request para aplicación manual de un conteo.
  public sealed class AplicarInventarioRequest {
    public int SucursalId { get; set; }
    public string? Motivo { get; set; }
    public int DocumentId { get; set; }
  }
  public sealed class InyectarConteoBody {
    public int DocumentId { get; set; }
    public List<ConteoItemDto> Items { get; set; } = default!;
    public string? IdempotencyKey { get; set; }
    public string? Modo { get; set; }
    public int SucursalId { get; set; }
  }

  // Resuelve las sucursales a las que tiene acceso el usuario.
  // Los roles de administración tienen acceso a TODAS las sucursales (devolvemos null = sin filtro).
  public static partial class SucursalesAutorizadas {
    /// <summary>
    /// Any one of the three roles is enough. ObtenerAsync tests the same three roles inline, so
    /// both must change together.
    /// </summary>
    public static bool EsAdmin(ClaimsPrincipal user) {
      return user.IsInRole("Administrator")
          || user.IsInRole("Admin")
          || user.IsInRole("Sistemas");
    }

    // Retorna null cuando el usuario tiene acceso total (Admin / Sistemas). En otro caso
    // retorna el HashSet de SucursalId autorizadas.
    // Cache 5 min por usuario+BD para no ejecutar la consulta en cada request.
    public static async Task<HashSet<int>?> ObtenerAsync(ClaimsPrincipal user, IConnectionStringAccessor csAccessor, IMemoryCache cache) {
      if (user.IsInRole("Administrator") || user.IsInRole("Admin") || user.IsInRole("Sistemas")) {
        return null;
      }
      string? idUsuarioClaim = user.FindFirst("IDUsuarioZALSAZO")?.Value;
      int userId;
      // A missing or non-numeric claim yields an empty set, meaning no branch is authorized, and
      // nothing is cached.
      if (string.IsNullOrEmpty(idUsuarioClaim) || !int.TryParse(idUsuarioClaim, out userId)) {
        return new HashSet<int>();
      }
      string cs = csAccessor.GetConexionZALSAZO() ?? "";
      // The connection string hash keeps entries for the same user on different databases apart.
      string key = $"var2{userId}:{cs.GetHashCode()}";
      if (cache.TryGetValue<HashSet<int>>(key, out HashSet<int>? cached) && cached != null) {
        // Callers get a copy, so changes to the returned set never reach the cached instance.
        return new HashSet<int>(cached);
      }
      var result = new HashSet<int>();
      // Any exception from the query or its enumeration is swallowed, leaving whatever ids were
      // read, possibly none.
      try {
        IEnumerable<int> autorizadas = await ObtenerSucursalesAutorizadasDesdeBDAsync(cs, userId);
        foreach (int sucId in autorizadas) result.Add(sucId);
      } catch {
      }
      // That result is cached for 300 seconds even when it is empty after a failure, and the user
      // keeps it until it expires.
      cache.Set(key, result, TimeSpan.FromSeconds(300));
      return new HashSet<int>(result);
    }

    // Helper de validación puntual: retorna true si la sucursal está autorizada para el
    // usuario actual (o si es admin).
    public static async Task<bool> EsAutorizadaAsync(ClaimsPrincipal user, IConnectionStringAccessor csAccessor, IMemoryCache cache, int sucursalId) {
      // Ids of zero or below are rejected before the lookup, even for administrators.
      if (sucursalId <= 0) return false;
      var allowed = await ObtenerAsync(user, csAccessor, cache);
      // A null set means unrestricted access, so any positive id passes.
      return allowed == null || allowed.Contains(sucursalId);
    }
  }
}
