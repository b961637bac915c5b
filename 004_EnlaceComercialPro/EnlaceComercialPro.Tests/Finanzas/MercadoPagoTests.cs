/*
 * Checks the MercadoPago webhook signature check and the payment-method mapping in MpCobroService
 * and MpRegistroCobro. Firma builds the signature header the service reads: an HMAC-SHA256 over a
 * manifest of data id, request id and timestamp, sent as "ts=...,v1=hex". The service is built
 * with only a webhook secret and a host environment, so only code that needs neither database nor
 * network runs. A separate test confirms that the cobros Razor view is compiled into the portal
 * assembly.
 */
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Razor.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.FileProviders;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class MercadoPagoTests
{
    /// <summary>
    /// Minimal host environment whose name is what the Development check reads.
    /// </summary>
    private sealed class Entorno(string nombre) : IWebHostEnvironment
    {
        public string EnvironmentName { get; set; } = nombre;
        public string ApplicationName { get; set; } = "";
        public string WebRootPath { get; set; } = "";
        public IFileProvider WebRootFileProvider { get; set; } = new NullFileProvider();
        public string ContentRootPath { get; set; } = "";
        public IFileProvider ContentRootFileProvider { get; set; } = new NullFileProvider();
    }

    private static MpCobroService Servicio(string? secreto, string entorno = "Production")
    {
        var config = new ConfigurationBuilder()
            .AddInMemoryCollection(new Dictionary<string, string?> { ["MercadoPago:WebhookSecret"] = secreto })
            .Build();
        // Null for the dependencies the signature check never touches.
        return new MpCobroService(null!, null!, config, NullLogger<MpCobroService>.Instance, null!, new Entorno(entorno), null!);
    }

    private static string Firma(string secreto, string dataId, string requestId, long ts)
    {
        using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secreto));
        // The manifest must match the service's format exactly, trailing semicolon included, and
        // the hex is lowercase.
        var v1 = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes($"id:{dataId};request-id:{requestId};ts:{ts};"))).ToLowerInvariant();
        return $"ts={ts},v1={v1}";
    }

    [Fact]
    public void El_webhook_firmado_con_el_secreto_se_acepta()
    {
        // A current timestamp in milliseconds, so it falls inside the accepted age window.
        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();

        Assert.True(Servicio("s3creto").ValidarFirmaWebhook(Firma("s3creto", "12345", "req-1", ts), "req-1", "12345"));
    }

    [Fact]
    public void Firma_ajena_vieja_o_incompleta_se_rechaza()
    {
        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        var mp = Servicio("s3creto");

        // Wrong secret, then a request id that differs from the signed one; both make the hash
        // differ.
        Assert.False(mp.ValidarFirmaWebhook(Firma("otro", "12345", "req-1", ts), "req-1", "12345"));
        Assert.False(mp.ValidarFirmaWebhook(Firma("s3creto", "12345", "req-1", ts), "req-2", "12345"));
        // A timestamp ten minutes old (10 × 60 × 1000 ms) is outside the window even though the
        // hash is correct.
        Assert.False(mp.ValidarFirmaWebhook(Firma("s3creto", "12345", "req-1", ts - 10 * 60 * 1000), "req-1", "12345"));
        // A header without ts, and a missing header, are refused without any hashing.
        Assert.False(mp.ValidarFirmaWebhook("v1=abc", "req-1", "12345"));
        Assert.False(mp.ValidarFirmaWebhook(null, "req-1", "12345"));
    }

    [Fact]
    public void Sin_secreto_solo_se_acepta_en_desarrollo()
    {
        // With no secret configured, nothing can be verified: production refuses, while
        // Development accepts even with no header.
        Assert.False(Servicio(null).ValidarFirmaWebhook(null, null, null));
        Assert.True(Servicio(null, "Development").ValidarFirmaWebhook(null, null, null));
        Assert.False(Servicio(null).WebhookSecretConfigurado);
    }

    [Fact]
    public void La_vista_de_cobros_que_pide_la_pagina_existe()
    {
        var portal = typeof(MpCobroService).Assembly;

        // Each compiled Razor view carries a RazorCompiledItemAttribute with its path, so the
        // view's presence is checked without rendering it.
        Assert.Contains("/Modulos/Finanzas/Views/CobrosMercadoPago.cshtml",
            portal.GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier));
    }

    /// <summary>
    /// Methods are matched loosely: "debvisa_x" still maps to 28 and "credmaster" to 04, and an
    /// unknown method falls back to 99.
    /// </summary>
    [Theory]
    [InlineData("transfer", "03")]
    [InlineData("debvisa_x", "28")]
    [InlineData("credmaster", "04")]
    [InlineData("cash", "01")]
    [InlineData("bitcoin", "99")]
    public void Cada_metodo_de_pago_va_a_su_forma_sat(string metodo, string forma)
        => Assert.Equal(forma, MpRegistroCobro.FormaPorMetodo(metodo));
}
