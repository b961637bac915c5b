/*
 * Pipeline stages a CRM action moves a prospect to, written from its caller. An accepted quote
 * moves it to the stage the public quote page uses for an accepted proposal.
 */
namespace EnlaceComercialPro.Modulos.Crm;

public static class AccionPipeline
{
    public const string CotizacionAceptada = "PropuestaAceptada";
}
