/*
 * Holds what the user integration screen renders: user rows, customer, branch and company options,
 * and the lists assigning users to branches and companies. Every collection starts empty, so the
 * view can loop over it without null checks.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

/// <summary>
/// ViewModel de la pantalla de integración de usuarios (identidades).
/// </summary>
public sealed class UsuariosPantalla
{
    public List<UsuarioFila> Usuarios { get; set; } = [];
    public List<ClienteOpcion> Clientes { get; set; } = [];
    public Dictionary<string, string> Modulos { get; set; } = new();
    /// <summary>
    /// Lookups ignore letter case, so tokens that differ only by case count as one entry.
    /// </summary>
    public HashSet<string> TokensApagados { get; set; } = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, string> Perfiles { get; set; } = new();
    public List<SucursalOpcion> Sucursales { get; set; } = [];
    public List<AsignacionSucursal> AsignacionesSucursales { get; set; } = [];
    public List<AsignacionEmpresa> AsignacionesEmpresas { get; set; } = [];
    public List<AsignacionBase> AsignacionesNomina { get; set; } = [];
    public List<AsignacionBase> AsignacionesContab { get; set; } = [];
    public List<EmpresaOpcion> EmpresasNomina { get; set; } = [];
    public List<EmpresaOpcion> EmpresasContab { get; set; } = [];
}
