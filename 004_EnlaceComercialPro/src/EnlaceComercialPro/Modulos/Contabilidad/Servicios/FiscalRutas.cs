/*
 * Roots of the fiscal file tree. Written from its caller (OpinionImssAutoService): the root is the
 * documents folder the compliance file uses (ExpedienteFiscalServicio.GetRutaDocumentosXmlBase).
 */
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class FiscalRutas
{
    public static string Raiz(IConfiguration config) => ExpedienteFiscalServicio.GetRutaDocumentosXmlBase(config);
}
