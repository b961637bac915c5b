/*
 * Written from its caller (SolicitudesCambioController): the folder of a company's HR documents,
 * under the program's file root (ExpedienteService.RaizArchivos): Personal/Documentos/<empresa>.
 * The last argument is the caller's selector; the folder does not depend on it.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal.Helpers;

public static class DocumentosServicio
{
    public static string rutaBaseEmpresa(IConfiguration config, string empresa, int selector) =>
        Path.GetFullPath(Path.Combine(ExpedienteService.RaizArchivos(config), "Personal", "Documentos", (empresa ?? "").Ruta()));
}
