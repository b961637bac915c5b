/*
 * Connection-string names the mobile sign-in reads, written from its caller (MovilLoginServicio).
 * The users live in the central database the mobile token handler and profile loader read
 * (ExpedienteCentralSql.ConfigKey).
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class CN
{
    public const string Usuarios = EnlaceComercialPro.Services.ExpedienteCentralSql.ConfigKey;
}
