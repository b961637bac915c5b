// Compile-only stand-in for the hidden name table Obf (column names held out of the source, read by InicioDatos):
// its contents are not in the source, so every member answers "" or 0.
namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class Obf
{
    public static string C(int id) => "";

    public static class N
    {
        public const int ColTableroId = 0;
    }
}
