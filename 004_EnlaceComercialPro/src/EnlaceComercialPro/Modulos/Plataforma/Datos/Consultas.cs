/*
 * Compile-only stand-in for the statement fragments of the company centre (Consultas.Get, read by
 * CentroEmpresasDatos). Its contents are not in the source: every key answers "", so the centre's
 * database reads do not run here.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

internal static class Consultas
{
    internal static string Get(string clave) => "";
}
