/*
 * Members of AccesoModulos moved out of AccesoModulos.cs: their targets are not in the build yet (see README).
 * This file stays on the exclusion list until they are.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

internal static partial class AccesoModulos
{
    internal static DateTime? VigenciaCertificado(byte[] certificado, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.MovimientosImssController.VigenciaCertificado(certificado);

    /// <summary>
    /// numero is not range-checked here. The four dates come back in the order
    /// RepseController.Cuatrimestre returns them.
    /// </summary>
    internal static (DateTime, DateTime, DateTime, DateTime) Cuatrimestre(int anio, int numero, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.Cuatrimestre(anio, numero);

    internal static (string, string, object) LeerYValidarAcuse(byte[] bytes, string nombre, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.LeerYValidarAcuse(bytes, nombre);

    /// <summary>
    /// This block body returns the controller's task directly, with no await, so it behaves like
    /// the expression-bodied wrappers. d has the same static type, object, as the third part of
    /// LeerYValidarAcuse's result.
    /// </summary>
    internal static Task<bool> GuardarAcuseAsistenteAsync(SqlConnection cn, object d, byte[] bytes, string nombre, string msg, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.GuardarAcuseAsistenteAsync(cn, d, bytes, nombre, msg);
    }

    /// <summary>
    /// The row type in the returned list is exactly the one AplicarFoliosAsync below accepts, so
    /// that list can be passed straight in.
    /// </summary>
    internal static (List<(int, int, string, DateTime, string, string)>, int, bool) ParsearTablaFolios(string texto, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.ParsearTablaFolios(texto);

    /// <summary>
    /// This wrapper takes a concrete SqlConnection and no transaction. The three ints and the
    /// message list come back unchanged.
    /// </summary>
    internal static Task<(int, int, int, List<string>)> AplicarFoliosAsync(SqlConnection cn, List<(int, int, string, DateTime, string, string)> folios, string usuario, int selector)
        => EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.AplicarFoliosAsync(cn, folios, usuario);

}
