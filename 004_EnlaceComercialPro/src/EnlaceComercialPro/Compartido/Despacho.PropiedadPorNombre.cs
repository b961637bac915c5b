/*
 * The property lookup by name that AsistenciaController.ReglasYPermutas.cs calls through Despacho.PropiedadPorNombre(Type, string),
 * written from that caller.
 */
internal static partial class Despacho
{
    internal static System.Reflection.PropertyInfo? PropiedadPorNombre(System.Type t, string nombre) => t.GetProperty(nombre);
}
