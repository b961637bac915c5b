/*
 * Exception for a journal entry whose debit and credit totals differ, carrying both sums and their
 * difference for the caller.
 */
namespace EnlaceComercialPro.Services.Contabilidad
{
    /// <summary>
    /// Se lanza cuando la suma de debe y haber de una póliza no cuadra.
    /// </summary>
    public class PolizaDescuadradaException : Exception
    {
        public decimal SumaDebe { get; }
        public decimal SumaHaber { get; }
        public decimal Diferencia { get; }

        public PolizaDescuadradaException(decimal sumaDebe, decimal sumaHaber)
            : base($"Póliza descuadrada. Debe: {sumaDebe:F2}, Haber: {sumaHaber:F2}, Diferencia: {sumaDebe - sumaHaber:F2}")
        {
            SumaDebe = sumaDebe;
            SumaHaber = sumaHaber;
            // The difference is debit minus credit, so it is negative when credit is larger. For
            // 100 and 99.5 it is 0.50, which the message shows with two decimals in the current
            // culture's format.
            Diferencia = sumaDebe - sumaHaber;
        }

        public PolizaDescuadradaException(decimal sumaDebe, decimal sumaHaber, string detalle)
            : base($"Póliza descuadrada. Debe: {sumaDebe:F2}, Haber: {sumaHaber:F2}, Diferencia: {sumaDebe - sumaHaber:F2} | Líneas: {detalle}")
        {
            SumaDebe = sumaDebe;
            SumaHaber = sumaHaber;
            Diferencia = sumaDebe - sumaHaber;
        }

        /// <summary>
        /// These overloads leave SumaDebe, SumaHaber and Diferencia at 0.
        /// </summary>
        public PolizaDescuadradaException(string message) : base(message) { }
        public PolizaDescuadradaException(string message, Exception inner) : base(message, inner) { }
    }
}
