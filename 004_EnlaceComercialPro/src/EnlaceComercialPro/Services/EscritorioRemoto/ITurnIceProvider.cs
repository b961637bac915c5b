/*
 * Returns ICE server entries for a session id as a plain object array.
 */
namespace EnlaceComercialPro.Services.EscritorioRemoto
{
    public interface ITurnIceProvider
    {
        object[] IceServersFor(string sid);
    }
}
