/*
 * Infonavit credit terms; the bimester defaults to 60 days, Umi to zero.
 */
using QuareNo.Motor.Fiscal;

namespace QuareNo.Motor.Modelo;

public sealed record CreditoInfonavit(
    ModoInfonavit Modo,
    decimal Factor,
    decimal DiasInfonavit,
    decimal DiasBimestre = 60m,
    decimal Umi = 0m,
    bool EsSalarioMinimo = false);
