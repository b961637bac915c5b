/*
 * Maps an XML document rooted at metadata, reading its id, version and file child elements as
 * strings.
 */
using System.Xml.Serialization;

namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

[XmlRoot("metadata")]
public sealed class MetaCrx
{
    [XmlElement("id")]      public string? id { get; set; }
    [XmlElement("version")] public string? version { get; set; }
    [XmlElement("file")]    public string? file { get; set; }
}
