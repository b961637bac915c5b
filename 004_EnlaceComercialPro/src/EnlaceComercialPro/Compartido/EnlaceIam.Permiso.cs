/*
 * EnlaceIam.Seguridad.Permisos.Permiso, written from its caller (Finanzas Print, FinanzasController.Imprimir.cs):
 * the permissions that let a user print any customer's CFDI. Their values are not in the source;
 * they are chosen as their own names.
 */
namespace EnlaceIam.Seguridad.Permisos;

public static class Permiso
{
    public const string RolAccesoTotal = nameof(RolAccesoTotal);
    public const string EntornoDesarrollador = nameof(EntornoDesarrollador);
    public const string DesarrolladorSistema = nameof(DesarrolladorSistema);
}
