/*
 * Piece of nsg while nsg.8.cs is out of the build: djhp carries only its arms that need nothing
 * outside the build (copied from nsg.8.cs). Delete this file when nsg.8.cs comes in.
 */
internal static partial class nsg
{
    internal static global::System.Threading.Tasks.Task<string?> djhp(string a, string p0, int __ordinal) =>
        __ordinal switch
        {
            2 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.AddExploradorDatos.DbMetaDeEmpresaAsync(a, p0),
            3 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.AddDeEmpresaAsync(a, p0),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.TecnicoAsync(a, p0),
        };
}
