/*
 * Immutable pay line: type code, number, description, amount, net flag.
 */
namespace QuareNo.Motor.Modelo;

public sealed record ConceptoCalculado(
    string Tipo,
    int Numero,
    string Descripcion,
    decimal Importe,
    bool AfectaNeto);
