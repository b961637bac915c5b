/*
 * Checks Despacho helpers that pick their behaviour from a trailing selector, plus the help
 * catalogue's key lookup and key validation.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Tests.Core;

public class DespachoCanalizacionYAyudaTests
{
    [Fact]
    public void CadaSelectorLlegaASuDestino()
    {
        // The same id 5 produces two different texts, so the trailing number alone chooses the
        // format.
        Assert.Equal("FAC-CFDI-5", Despacho.TextoDeIdLargo(5, 1));
        Assert.Equal("RepLibroBanco:5", Despacho.TextoDeIdLargo(5, 2));
        // Folder rule 1 accepts a folder named bin and rejects one named obj. Only the name
        // matters, since DirectoryInfo does not need the folder to exist.
        Assert.True(Despacho.ReglaCarpeta(new DirectoryInfo(Path.Combine(Path.GetTempPath(), "bin")), 1));
        Assert.False(Despacho.ReglaCarpeta(new DirectoryInfo(Path.Combine(Path.GetTempPath(), "obj")), 1));
        Assert.StartsWith("Baja rechazada por el IMSS", Despacho.TextoDeBanderaYTexto(false, "NSS inválido", 2));
    }

    [Fact]
    public void LaAyudaSeBuscaPorMenuSinDistinguirMayusculas()
    {
        // Lookup ignores case and returns the catalogue's stored key, which need not match the
        // menu text. A blank menu falls back to the unknown-menu constant.
        Assert.Equal("Clientes-Importar", AyudaCatalogo.ClavePara("clientes.importar"));
        Assert.Equal("Ventas.Nueva", AyudaCatalogo.ClavePara("Ventas.Nueva"));
        Assert.Equal(NucleoNavegacion.MenuDesconocido, AyudaCatalogo.ClavePara(" "));
        Assert.Equal(ReglasAyuda.PantallaSinIdentificar, AyudaCatalogo.NombrePara(""));
        // The unidentified-screen group sorts first in PorGrupo.
        Assert.Equal(ReglasAyuda.PantallaSinIdentificar, AyudaCatalogo.PorGrupo().First().Key);
    }

    [Fact]
    public void UnaClaveDeAyudaSoloLlevaLetrasAsciiDigitosYGuiones()
    {
        Assert.True(AyudaCatalogo.ClaveValida("Dif-Ninos"));
        Assert.False(AyudaCatalogo.ClaveValida("Clientes.Editar"));
        Assert.False(AyudaCatalogo.ClaveValida("Niños"));
        // A hyphen is allowed, while a dot and a non-ASCII letter are refused. A key one character
        // over TamanoMaximoClave is also refused.
        Assert.False(AyudaCatalogo.ClaveValida(new string('a', ReglasValidacionAyudaUsuario.TamanoMaximoClave + 1)));
    }
}
