/*
 * Holds the message for a credentials error, plus a flag that defaults to false.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed record ErrorCredenciales(string Mensaje, bool FormatoOkMessage = false);
