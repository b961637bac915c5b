/*
 * Immutable record pairing an invoice file's bytes with its content type and name.
 */
#nullable enable
namespace EnlaceComercialPro.Modulos.Facturacion.Modelos;

public sealed record ArchivoCfdi(byte[] Bytes, string TipoContenido, string Nombre);
