/*
 * Parses XML from a string, a byte array or a file path into an XDocument, always through one
 * reader configuration that rejects DTDs and resolves no external resources.
 */
using System.IO;
using System.Xml;
using System.Xml.Linq;


namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Lectura de XML no confiable: sin DTD y sin resolución de entidades externas.
public static class XmlSeguro
{
    static XmlReaderSettings AjustesLectura()
    {
        // Prohibit makes any DOCTYPE throw an XmlException instead of skipping it.
        return new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
    }
    public static XDocument Leer(string xml)
    {
        // A null string is read as empty, which still fails to load because there is no root
        // element.
        using var lector = XmlReader.Create(new StringReader(xml ?? ""), AjustesLectura());
        return XDocument.Load(lector);
    }
    public static XDocument Leer(byte[] xml)
    {
        using var ms = new MemoryStream(xml);
        using var lector = XmlReader.Create(ms, AjustesLectura());
        return XDocument.Load(lector);
    }
    public static XDocument LeerArchivo(string ruta)
    {
        using var lector = XmlReader.Create(ruta, AjustesLectura());
        return XDocument.Load(lector);
    }
}
