// Written from its caller (LicenciasController.SellarEmpresaCrmAsync): the commercial seal of a new CRM company
// is the origin stamp EmpresasCrmDatos already writes.
using System.Data;
using EnlaceComercialPro.Modulos.Crm.Datos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Soporte;

public static class SoporteCrmBridge
{
    public static Task AprobacionComercialAsync(IDbConnection cn, int idEmpresa, string idEmpresaOrigen) =>
        EmpresasCrmDatos.SellarEmpresaOrigenAsync(cn, idEmpresa, idEmpresaOrigen);
}
