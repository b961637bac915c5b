/*
 * Writes a settings file whole or not at all (ArchivoAtomico). Written from its caller,
 * CredencialesIntegracion.
 */
using System.Text;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class ArchivoJsonSeguro
{
    public static Task EscribirAsync(string ruta, string contenido, Encoding? codificacion)
    {
        ArchivoAtomico.Escribir(ruta, contenido, codificacion);
        return Task.CompletedTask;
    }
}
