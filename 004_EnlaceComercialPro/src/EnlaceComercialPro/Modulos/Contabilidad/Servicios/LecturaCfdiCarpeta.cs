/*
 * Three read outcomes; Valido shares Ok's value, so they compare equal.
 */
namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public enum LecturaCfdiCarpeta { Ok, ErrorXml, DeOtraEmpresa, Valido = Ok }
