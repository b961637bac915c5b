/*
 * Written from its caller (PlataformaPageController.GetStatusSdk): the tenant the SDK status is
 * asked for when the request carries none. Its value is not in the source: it is held like a
 * hidden value ("") and only keys the status cache.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class TenantDefaults
{
    public const string Plataforma = "";
}
