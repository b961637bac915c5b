/*
 * Checks the account-statement rules that work without a database: parsing and ordering the date
 * range, choosing credit days and reading the client from the session. It also checks the text of
 * the real-balance SQL for an invoice.
 */
using System.Security.Claims;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class EstadoCuentaReglasTests
{
    [Fact]
    public void Periodo_de_fechas_invertidas_se_ordena_y_termina_un_dia_despues()
    {
        // Reversed dates are swapped, and FinExclusivo is Fin plus one day, so a "< FinExclusivo"
        // filter covers the whole last day.
        var p = EstadoCuentaReglas.Periodo("2025-05-10", "2025-05-02", new DateTime(2025, 6, 1));

        Assert.Equal(new DateTime(2025, 5, 2), p.Inicio);
        Assert.Equal(new DateTime(2025, 5, 10), p.Fin);
        Assert.Equal(new DateTime(2025, 5, 11), p.FinExclusivo);
        Assert.True(p.ConInicio);
    }

    [Fact]
    public void El_saldo_real_de_la_factura_resta_los_pagos_de_su_propia_clave()
    {
        var sql = EnlaceComercialPro.Modulos.Finanzas.Datos.FinanzasSql.SaldoRealFactura("dv");

        // Only the SQL text is checked: payments are tied to the invoice through the alias passed
        // in.
        Assert.Contains("pd.IdDocumentoOrigen = dv.Id", sql);
    }

    [Fact]
    public void Periodo_sin_fechas_va_de_1900_a_hoy()
    {
        // A missing start falls back to the floor date and ConInicio is false. An unparseable end
        // falls back to the reference day with its time dropped.
        var p = EstadoCuentaReglas.Periodo(null, "x", new DateTime(2025, 6, 1, 15, 0, 0));

        Assert.Equal(new DateTime(1900, 1, 1), p.Inicio);
        Assert.Equal(new DateTime(2025, 6, 1), p.Fin);
        Assert.False(p.ConInicio);
    }

    /// <summary>
    /// A manual value outside 0–365 is ignored in favor of the condition's days, and with neither
    /// the DiasCreditoSinCondicion constant is used.
    /// </summary>
    [Theory]
    [InlineData(10, 45, 10)]
    [InlineData(400, 45, 45)]
    [InlineData(-1, null, EstadoCuentaReglas.DiasCreditoSinCondicion)]
    [InlineData(null, 15, 15)]
    public void DiasCredito_el_manual_solo_vale_entre_0_y_365(int? manual, int? condicion, int esperado)
        => Assert.Equal(esperado, EstadoCuentaReglas.DiasCredito(manual, condicion));

    [Fact]
    public void Sin_sesion_no_hay_cliente()
    {
        // Both a null principal and an unauthenticated identity yield no client.
        Assert.Null(EstadoCuentaReglas.ClienteDeLaSesion(null));
        Assert.Null(EstadoCuentaReglas.ClienteDeLaSesion(new ClaimsPrincipal(new ClaimsIdentity())));
    }
}
