/*
 * The property lookup by name that AsistenciaController part .3 calls through nsg.dhzx(Type, string),
 * written from that caller.
 */
internal static partial class nsg
{
    internal static System.Reflection.PropertyInfo? dhzx(System.Type t, string nombre) => t.GetProperty(nombre);
}
