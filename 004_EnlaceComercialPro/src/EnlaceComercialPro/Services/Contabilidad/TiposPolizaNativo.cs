/*
 * Native entry types numbered in sequence from 1 to 8 as named constants, kept apart from the
 * DefinicionesPoliza ids.
 */
namespace EnlaceComercialPro.Services.Contabilidad
{
    public static class TiposPolizaNativo
    {
        public const int Ingresos = 1;
        public const int Egresos = 2;
        public const int Diario = 3;
        public const int Orden = 4;
        public const int Estadisticas = 5;
        public const int DiarioG = 6;
        public const int DiarioV = 7;
        public const int DiarioC = 8;
    }
}
