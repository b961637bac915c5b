/*
 * The permission a page asks for (written from its caller, the precompiled BridgePool view, which
 * marks itself as an administrator page in ViewBag.Permiso).
 */
namespace EnlaceComercialPro.Seguridad;

public enum Permiso
{
    Administrador,
}
