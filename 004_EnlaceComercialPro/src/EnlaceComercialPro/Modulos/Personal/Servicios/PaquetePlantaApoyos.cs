/*
 * Written from its caller (PaquetePlantaService): the receipt file name and printable HTML of a
 * stamped payroll CFDI (Nomina's CfdiNominaRepresentacionImpresa), and the read of an uploaded
 * centre document, refused outside the company's folder (CentrosDocumentosController.LeerSeguro).
 */
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Personal.Controllers;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

internal static class FacturasRecibosHelper
{
    public static string NombreArchivo(XDocument doc, string uuid) => CfdiNominaRepresentacionImpresa.NombreArchivo(doc, uuid);

    public static string facturaSatRecibo(XDocument doc, string uuid, string? logo) => CfdiNominaRepresentacionImpresa.Render(doc, uuid, logo);
}

internal static class Paths
{
    public static byte[]? LeerArchivo(IConfiguration config, string? slug, string? ruta) => CentrosDocumentosController.LeerSeguro(config, slug, ruta);
}
