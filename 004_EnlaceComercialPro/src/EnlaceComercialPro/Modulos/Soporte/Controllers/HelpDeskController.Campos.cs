/*
 * Holds the help desk controller's injected collaborators, its caller-name helper and several
 * small request body types. The constructor stores thirteen services in readonly fields that the
 * controller's actions call, and `Usuario()` supplies the acting user's name for ownership checks
 * and audit records.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Ia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.PolizaLicencia;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Tiempo;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Vinculos;
using EnlaceComercialPro.Services.Crm;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

// The fields and constructor the module pieces use, carried from the SynoBex copy (SynoBex/Modulos/Soporte/
// Controllers/HelpDeskController.2.cs), and the request types of the module's main file, which stays out.
public partial class HelpDeskController : Controller
{
    private readonly ICrmDbContext _crmDb;
    private readonly IHelpDeskRepository _repo;
    private readonly ICatalogosService _cat;
    private readonly ICsatService _csat;
    private readonly IAdjuntosService _adj;
    private readonly IVinculosService _vin;
    private readonly ITiempoService _tiempo;
    private readonly IPolizaLicenciaService _polizaLic;
    private readonly IHelpDeskExtrasService _extras;
    private readonly IHelpDeskResumenService _resumen;
    private readonly IHelpDeskIaService _ia;
    private readonly IClientesLorlerelService _lorlerel;
    private readonly IHelpDeskCatalogosAdminService _catAdmin;

    /// <summary>
    /// Arguments are assigned without null checks, so a null service is stored as is and fails only
    /// when an action uses it.
    /// </summary>
    public HelpDeskController(
        ICrmDbContext crmDb,
        IHelpDeskRepository repo,
        ICatalogosService cat,
        ICsatService csat,
        IAdjuntosService adj,
        IVinculosService vin,
        ITiempoService tiempo,
        IPolizaLicenciaService polizaLic,
        IHelpDeskExtrasService extras,
        IHelpDeskResumenService resumen,
        IHelpDeskIaService ia,
        IClientesLorlerelService lorlerel,
        IHelpDeskCatalogosAdminService catAdmin)
    {
        _crmDb = crmDb;
        _repo = repo;
        _cat = cat;
        _csat = csat;
        _adj = adj;
        _vin = vin;
        _tiempo = tiempo;
        _polizaLic = polizaLic;
        _extras = extras;
        _resumen = resumen;
        _ia = ia;
        _lorlerel = lorlerel;
        _catAdmin = catAdmin;
    }

    /// <summary>
    /// Falls back to "sistema" when there is no identity or no name, so actions always get a
    /// non-null user string.
    /// </summary>
    private string Usuario() => User.Identity?.Name ?? "sistema";

    /// <summary>
    /// Usuarios has no initializer, so a body that omits it binds to a null list.
    /// </summary>
    public class MiembrosEquipoReq { public List<int> Usuarios { get; set; } }
    /// <summary>
    /// Both strings may arrive null; SolicitarCierre defaults a null Tipo to the normal closure
    /// type and treats a null Justificacion as empty.
    /// </summary>
    public class SolicitudCierreRequest {
        public string Tipo { get; set; }
        public string Justificacion { get; set; }
    }
    /// <summary>
    /// An omitted Nivel binds to 0.
    /// </summary>
    public class CambioNivelReq { public int Nivel { get; set; } }
    public class AsignarReq     { public string AsignadoA { get; set; } }
    public class AvisosInternosReq { public bool Activo { get; set; } }
}
