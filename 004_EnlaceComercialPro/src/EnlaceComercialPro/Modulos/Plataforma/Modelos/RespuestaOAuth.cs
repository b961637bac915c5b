/*
 * Holds one OAuth outcome as an immutable pair of a kind and its text value.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed record RespuestaOAuth(TipoRespuestaOAuth Tipo, string Valor);
