/*
 * Result codes for stock lookups and suggestions, where Ok is each enum's default.
 */
namespace SynoBex.Modulos.Inventarios.Servicios;

public enum ResultadoExistencia { Ok, RespuestaInvalida, SinBridge }

public enum ResultadoSugerencia { Ok, IaNoDisponible, NoInterpretable }
