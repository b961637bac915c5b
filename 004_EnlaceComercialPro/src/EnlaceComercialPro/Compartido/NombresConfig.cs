/*
 * Compile-only stand-in: the setting names the code reads through NombresConfig are not in the source.
 * AppUrl answers "", so readers fall back to the request's own scheme and host.
 */
namespace EnlaceComercialPro;

public static class NombresConfig
{
    public const string AppUrl = "";
}
