/*
 * Pins the static rules in ReglasProveedorSdk that are used when saving a supplier. They cover
 * reading and normalizing the RFC, the postal code check, whether a new supplier needs a duplicate
 * check and the lock name that guards it, rewriting the person-type field in the body, and parsing
 * the bridge's reply.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Compras.Servicios;

namespace EnlaceComercialPro.Tests.Compras;

public class ReglasProveedorSdkTests
{
    [Fact]
    public void UnAltaNueva_ConRfcNoGenerico_RevisaDuplicadoBajoCandadoPorRfc()
    {
        var data = JsonDocument.Parse("""{"id":0,"rfc":" abc010101xy1 ","cp":"01234"}""").RootElement;
        // Normalizar turns " abc010101xy1 " into ABC010101XY1: trimmed and uppercased, as the lock
        // name below shows.
        var rfc = ReglasProveedorSdk.Normalizar(ReglasProveedorSdk.Texto(data, "rfc"));

        Assert.True(ReglasProveedorSdk.CpValido(ReglasProveedorSdk.Texto(data, "cp")));
        // An id of 0 marks a new supplier, and a non-generic RFC is one that needs the duplicate
        // check.
        Assert.True(ReglasProveedorSdk.RevisaDuplicadoAlta(ReglasProveedorSdk.BeId(data), rfc, generico: false));
        // The lock name is a fixed prefix followed by the normalized RFC, so two saves with the
        // same RFC contend for the same lock.
        Assert.Equal("CompraMilagros_PROVEEDOR_RFC_ABC010101XY1", ReglasProveedorSdk.Candado(rfc));
    }

    [Fact]
    public void ElRfcAnidadoEnLosDatosFiscales_SeLee()
    {
        var data = JsonDocument.Parse("""{"fiscalData":{"rfc":"ABC010101XY1"}}""").RootElement;
        // The RFC is also read from inside the nested "fiscalData" object.
        Assert.Equal("ABC010101XY1", ReglasProveedorSdk.RfcEnviado(data));
    }

    [Fact]
    public void UnaEdicionOUnRfcGenerico_NoRevisaDuplicado_YElCpExigeCincoDigitos()
    {
        // An id of 15 is an edit, so there is no duplicate check. A generic RFC is exempt even for
        // a new supplier. Four digits fail the postal code rule.
        Assert.False(ReglasProveedorSdk.RevisaDuplicadoAlta(15, "ABC010101XY1", false));
        Assert.False(ReglasProveedorSdk.RevisaDuplicadoAlta(0, "XAXX010101000", true));
        Assert.False(ReglasProveedorSdk.CpValido("1234"));
    }

    [Fact]
    public void ElTipoDePersona_ReemplazaLaClasificacionDelCuerpo()
    {
        // The PascalCase key is dropped and a camelCase "clasificationActivity" is written with
        // the new value, so only one copy remains.
        var salida = ReglasProveedorSdk.ConTipoPersona("""{"name":"X","ClasificationActivity":"M"}""", "F");
        var raiz = JsonDocument.Parse(salida).RootElement;
        Assert.Equal("F", raiz.GetProperty("clasificationActivity").GetString());
        Assert.False(raiz.TryGetProperty("ClasificationActivity", out _));
    }

    [Theory]
    [InlineData("""{"ok":true,"mensaje":"listo"}""", true, "listo")]
    [InlineData("""{"ok":false,"mensaje":"PROVEEDOR_NO_EDITABLE"}""", false, "PROVEEDOR_NO_EDITABLE")]
    [InlineData("<html>502</html>", false, null)]
    public void LaRespuestaDelBridge_SeLeeSinRomperseConHtml(string contenido, bool ok, string? msg)
    {
        // An HTML error page yields (false, null) instead of throwing on JSON parsing.
        Assert.Equal((ok, msg), ReglasProveedorSdk.LeerBridge(contenido));
    }
}
