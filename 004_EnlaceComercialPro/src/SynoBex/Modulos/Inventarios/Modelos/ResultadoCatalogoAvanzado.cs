/*
 * Result codes for advanced catalog operations: bulk edits, general saves, flag changes, kit
 * definitions and undo. Ok is the first member of every enum here, so it is also each enum's
 * default value.
 */
namespace SynoBex.Modulos.Inventarios.Modelos;

/// <summary>
/// Resultados de las operaciones avanzadas del catálogo.
/// </summary>
public enum ResultadoMasivo { Ok, Ocupado, TokenInvalido, ErrorValidacion, Cambiaron }
public enum ResultadoGeneral { Ok, NoEncontrado, ClaveDuplicada, ClaveDeProductoBorrado, BloqueadoPorReciente }

public enum ResultadoFlags { Ok, NoEncontrado, ConMovimientos }

public enum ResultadoKit { Ok, NoEncontrado, NoEsPaquete, ErrorLista, ComponentesInvalidos, Ciclo }

public enum ResultadoDeshacer { Ok, Ocupado, NoEncontrado, YaDeshecho, CampoNoReconocido }
