/*
 * Piece of nsg while nsg.8.cs is out of the build: djgw carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task<(int Fallos, bool Bloqueado)> djgw( global::System.Data.IDbConnection a, int p0, int __ordinal )
        => __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BloqueoCuentaDatos.ConfirmarFalloAsync( a, p0 ),
        };
}
