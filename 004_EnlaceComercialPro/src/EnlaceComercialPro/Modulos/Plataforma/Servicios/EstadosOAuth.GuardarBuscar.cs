/*
 * Guardar and Buscar, the names Despacho.PlataformaCuentas.cs (GuardarEstadoOAuth, BuscarEstadoOAuth) calls, written from that file: Guardar stores
 * a pending state at the given time and returns its nonce; Buscar hands it back once, judged at the
 * given time.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class EstadosOAuth
{
    public static string Guardar(string email, string usuario, DateTime ahoraUtc) => Nuevo(email, usuario, ahoraUtc);

    public static OAuthPendiente? Buscar(string nonce, DateTime ahoraUtc) => Consumir(nonce, ahoraUtc);
}
