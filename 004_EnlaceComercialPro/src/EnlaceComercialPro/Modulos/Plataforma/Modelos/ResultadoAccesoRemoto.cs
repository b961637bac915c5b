/*
 * Pairs an integer status with an optional body of any type.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public sealed record ResultadoAccesoRemoto(int Estado, object? Cuerpo);
