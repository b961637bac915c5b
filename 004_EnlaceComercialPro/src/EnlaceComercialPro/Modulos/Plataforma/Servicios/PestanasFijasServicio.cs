/*
 * Written from PestanasFijasController: the steps it names between the stored text of a user's
 * pinned tabs (PestanasFijasDatos) and their configuration (PestanasFijas).
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

internal static class PestanasFijasServicio
{
    internal static Task<string?> Malla(string cs, int uid) => PestanasFijasDatos.LeerAsync(cs, uid);

    internal static PestanasFijas.Config Interpretar(string? json) => PestanasFijas.Leer(json);

    internal static string Serializar(PestanasFijas.Config c) => PestanasFijas.Serializar(c);

    internal static Task<bool> GuardarMalla(string cs, int uid, string json) => PestanasFijasDatos.GuardarAsync(cs, uid, json);
}
