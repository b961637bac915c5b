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
        => EnlaceComercialPro.Modulos.Personal.Controllers.MovimientosImssController.ExtraerVigenciaCert(certificado);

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

}
