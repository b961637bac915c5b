/*
 * Outcome of a key request: done, rejected, or without authorization.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public enum EstadoClave { Hecho, Rechazada, SinAutorizacion }
