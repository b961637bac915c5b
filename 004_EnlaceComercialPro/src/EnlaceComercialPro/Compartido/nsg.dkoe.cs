/*
 * Piece of nsg while nsg.9.cs is out of the build: dkoe copied from nsg.9.cs. Delete this file when
 * nsg.9.cs comes in.
 */
internal static partial class nsg
{
    internal static bool dkoe(System.ReadOnlySpan<System.Byte> data, System.Int32 selector)
    {
        switch (selector)
        {
            case 1:
                return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoReglas.EsXlsx(data);
            default:
                return global::EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.EsPdf(data);
        }
    }
}
