/*
 * Checks a column-type formatter, a reversible backup cipher, a postal-code rule and the refusal
 * to edit the main company.
 */
using System.Text.Json;

namespace EnlaceComercialPro.Tests.Core;

public class DespachoSistemaYServiciosTests
{
    [Fact]
    public void ElTipoDeColumnaNvarcharSeEscribeEnCaracteres()
    {
        // The row is the raw nested tuple the helper takes. Length 100 with type nvarchar comes
        // out as nvarchar(50), so the stored length is halved to characters.
        var fila = new ValueTuple<string, string, short, byte, byte, bool, bool, ValueTuple<object, object, string, string, string>>(
            "Nombre", "nvarchar", 100, 0, 0, true, false, new ValueTuple<object, object, string, string, string>(null!, null!, null!, null!, null!));

        Assert.Equal("nvarchar(50)", Despacho.TipoSqlDeColumna(fila, 0));
    }

    [Fact]
    public void UnRespaldoCifradoSeRecuperaConLaMismaClave()
    {
        var clave = new byte[32];
        var iv = new byte[16];
        // Both calls use the same key and IV; the last argument 1 encrypts and 0 decrypts, giving
        // back the original bytes.
        clave[0] = 7; iv[0] = 3;
        var datos = System.Text.Encoding.UTF8.GetBytes("respaldo");

        var cifrado = Despacho.CifradoRespaldo(datos, clave, iv, 1);

        Assert.NotEqual(datos, cifrado);
        Assert.Equal(datos, Despacho.CifradoRespaldo(cifrado, clave, iv, 0));
    }

    [Fact]
    public void LaReglaDeCodigoPostalDeCartaPortePideCincoDigitos()
    {
        // Rule 17 accepts five digits and rejects four.
        Assert.True(Despacho.ReglaTexto("01234", 17));
        Assert.False(Despacho.ReglaTexto("1234", 17));
    }

    [Fact]
    public async Task LaEmpresaPrincipalNoSeEdita()
    {
        using var doc = JsonDocument.Parse("{\"id\":1,\"Nombre\":\"Acme\"}");

        var r = await EnlaceComercialPro.Modulos.Ventas.Servicios.EmpresasPropiasServicio.PrepararAsync("", doc.RootElement);

        // A payload with id 1 is refused with status 400 and no body.
        Assert.Equal(400, r.Estado);
        Assert.Null(r.Cuerpo);
    }
}
