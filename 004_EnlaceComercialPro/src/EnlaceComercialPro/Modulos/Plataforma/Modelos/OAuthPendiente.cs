using System;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>(email, username, exp UTC) del primer paso del login social.</summary>
    public sealed record OAuthPendiente(string Email, string Usuario, DateTime Exp);
}
