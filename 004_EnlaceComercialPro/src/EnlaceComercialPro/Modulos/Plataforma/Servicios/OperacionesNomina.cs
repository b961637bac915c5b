/*
 * Written from its caller (NominaBasePortal): the payroll bases a long operation (moving the portal
 * base out and back) is running on, with who started it, so a second one on the same base is
 * refused while the first runs. In memory, per process.
 */
using System.Collections.Concurrent;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class OperacionesNomina
{
    private static readonly ConcurrentDictionary<string, string> EnMarcha = new(StringComparer.OrdinalIgnoreCase);

    public static bool EnCurso(string db) => EnMarcha.ContainsKey(db);

    public static void Iniciar(string db, string descripcion) => EnMarcha[db] = descripcion;

    public static void Terminar(string db) => EnMarcha.TryRemove(db, out _);
}
