namespace EnlaceComercialPro.Modulos.Compras.Servicios
{
    /// <summary>Genera el documento (HTML y PDF) de una orden de compra.</summary>
    public interface IOrdenCompraPdfService
    {
        Task<OrdenCompraDocumento> GenerarAsync(long ocId);
    }
}
