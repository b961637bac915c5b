// Compile-only stand-in for the hidden message table SuiteWeb.Textos: its texts are not in the source, so every entry answers "".
namespace EnlaceComercialPro;

public static class SuiteWeb
{
    public static class Textos
    {
        public static string Format(int indice) => "";
    }
}
