// Written from its callers: the names of the access policies SeguridadPortalRegistro registers.
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PoliticasAcceso
{
    public const string Interno = "Interno";
}
