/*
 * SnapshotService, written from its caller (ProductosSDKController.MasivoCaractAplicar.cs): change tracking is active
 * when the batch tables that keep each bulk change's before/after values exist.
 */
using EnlaceComercialPro.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class SnapshotService
{
    public static Task<bool> EsTrackingActivoAsync(string cs) => ProductosMasivosDatos.TablasLoteCaractExistenAsync(cs);
}
