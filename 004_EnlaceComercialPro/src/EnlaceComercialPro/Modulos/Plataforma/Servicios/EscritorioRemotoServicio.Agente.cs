/*
 * The two static members EscritorioRemotoController names on EscritorioRemotoService, written from
 * it: the announced machines and the trailer appended to the agent installer.
 */
using EnlaceComercialPro.Services.EscritorioRemoto;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public sealed partial class EscritorioRemotoServicio
{
    public static object[] Equipos() => HostRegistry.Listar();

    public static byte[] ConfigTrailer(string sitio, string token) => ReglasEscritorioRemoto.Trailer(sitio, token);
}
