/*
 * Members of Intermediarios moved out of Intermediarios.cs: their targets are not in the build yet (see README).
 * This file stays on the exclusion list until they are.
 */
internal static partial class Intermediarios
{
    internal static System.ValueTuple<string, System.Nullable<System.DateTime>, int[], System.Nullable<int>, System.Nullable<int>> InterpretarArchivoIdse(string texto, int selector)
    {
        // Parses the text of an IDSE file into a string, an optional date, an int array and two
        // optional ints.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.InterpretarArchivo(texto);
    }

    internal static System.Func<string, string> ConexionFiel(int selector)
    {
        // Returns ConexionFiel itself as a delegate, not the result of calling it, so the caller
        // invokes it later with a string.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.ConexionFiel;
    }

}
