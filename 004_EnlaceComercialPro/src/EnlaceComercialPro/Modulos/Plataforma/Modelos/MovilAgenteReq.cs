/*
 * Request body with one optional sales-agent contact id, which the type allows to be null.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class MovilAgenteReq
{
    public long? SalesRepContactID { get; set; }
}
