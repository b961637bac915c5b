namespace EnlaceComercialPro.Services;

/// <summary>The company's fiscal issuer data cannot be read (no connection or no issuer set up).</summary>
public class EmisorFiscalNoDisponibleException : Exception
{
    public EmisorFiscalNoDisponibleException(string mensaje) : base(mensaje) { }
}
