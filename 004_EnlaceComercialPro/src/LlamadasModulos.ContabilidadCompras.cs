/// <summary>
/// Forwards each call from the web layer to exactly one method in the accounting, payroll, platform
/// or purchasing modules and returns that method's result or task unchanged. Where a method has a
/// switch, the trailing int (cual, or cualIgual in CuadrarImportesAsync) picks the target: the
/// listed numbers pick specific calls, and every other value, including 0 and negatives, falls to
/// the default branch. Methods without a switch reach the same target whatever number is passed.
/// Tasks are returned without await, and nothing here opens, commits or disposes the connections
/// and transactions it receives.
/// </summary>
internal static partial class LlamadasModulos
{
    /// <summary>
    /// cual 1 returns CatalogoCuentasAsync and 2 returns NombresCuentasAsync, both from
    /// ReportesContablesDatos; any other value, such as 0 or 3, goes to
    /// AuditoriaContableDatos.RastreoPorEjercicioAsync, so a wrong number yields that list instead
    /// of an error.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> ConsultaCuentasAsync(string ce, string dt, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.CatalogoCuentasAsync(ce, dt);
            case 2: return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.NombresCuentasAsync(ce, dt);
            default: return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.RastreoPorEjercicioAsync(ce, dt);
        }
    }

    /// <summary>
    /// Forwards ce, dt and ejercicio to AuditoriaContableDatos and returns its list as is.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CuentasConTraspasoAlteradoAsync(string ce, string dt, int ejercicio, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CuentasConTraspasoAlteradoAsync(ce, dt, ejercicio);
    }

    /// <summary>
    /// The account is identified by the string cuenta here, while SaldoInicialCuentaAsync
    /// identifies it by the int cuentaId, so callers need the matching form for each.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> HistorialCuentaAsync(string ce, string dt, string cuenta, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.HistorialCuentaAsync(ce, dt, cuenta);
    }

    /// <summary>
    /// cual 1 selects CfdisContabilizadosAsync and any other value CanceladasConPolizaAsync; both
    /// receive the same ce, dt, moduloAdd and activo, so the two lists can be requested with
    /// identical filters.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CfdisConPolizaAsync(string ce, string dt, string moduloAdd, int activo, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisContabilizadosAsync(ce, dt, moduloAdd, activo);
            default: return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CanceladasConPolizaAsync(ce, dt, moduloAdd, activo);
        }
    }

    /// <summary>
    /// Returns a single string-keyed dictionary rather than a list, looked up by the same cuenta
    /// string that HistorialCuentaAsync takes.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IDictionary<string, object>> CuentaAsync(string ce, string dt, string cuenta, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.CuentaAsync(ce, dt, cuenta);
    }

    /// <summary>
    /// ejercicio, cuentaId and tipoSaldo are all ints forwarded by position, so swapping two of
    /// them still compiles; keep the order ejercicio, cuentaId, tipoSaldo.
    /// </summary>
    internal static System.Threading.Tasks.Task<double> SaldoInicialCuentaAsync(string ce, string dt, int ejercicio, int cuentaId, int tipoSaldo, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.SaldoInicialCuentaAsync(ce, dt, ejercicio, cuentaId, tipoSaldo);
    }

    /// <summary>
    /// Forwards the month range mes to mesHasta and cualCuentas to the target; cualCuentas belongs
    /// to ReportesContablesDatos, while cual is this class's routing number.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> MovimientosCuentaAsync(string ce, string dt, int ejercicio, int mes, int mesHasta, int cualCuentas, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.MovimientosCuentaAsync(ce, dt, ejercicio, mes, mesHasta, cualCuentas);
    }

    /// <summary>
    /// Takes ejercicio and ano as two separate ints before mes and forwards all three in that
    /// order.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> PolizasDelPortalAsync(string ce, string dt, int ejercicio, int ano, int mes, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.PolizasDelPortalAsync(ce, dt, ejercicio, ano, mes);
    }

    /// <summary>
    /// Uses the same ejercicio, mes, mesHasta and cualCuentas arguments as MovimientosCuentaAsync
    /// and BalanzaAsync, so one set of filter values can be reused across the three calls.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<decimal, decimal>> CargosSaldosVsMovimientosAsync(string ce, string dt, int ejercicio, int mes, int mesHasta, int cualCuentas, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.CargosSaldosVsMovimientosAsync(ce, dt, ejercicio, mes, mesHasta, cualCuentas);
    }

    /// <summary>
    /// Returns a double, while CargosSaldosVsMovimientosAsync returns decimals, so combining the
    /// two in arithmetic needs an explicit conversion.
    /// </summary>
    internal static System.Threading.Tasks.Task<double> UtilidadEjercicioAsync(string ce, string dt, int ejercicio, int mes, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.UtilidadEjercicioAsync(ce, dt, ejercicio, mes);
    }

    /// <summary>
    /// Adds cHasta and the compactas flag to the shared range arguments; eight values are forwarded
    /// in order.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> BalanzaAsync(string ce, string dt, int ejercicio, int mes, int mesHasta, int cualCuentas, int cHasta, bool compactas, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.BalanzaAsync(ce, dt, ejercicio, mes, mesHasta, cualCuentas, cHasta, compactas);
    }

    /// <summary>
    /// The int list returned has the type the ejercicio arguments of the other report calls take.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<int>> EjerciciosAsync(string ce, string dt, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.EjerciciosAsync(ce, dt);
    }

    /// <summary>
    /// The count call here and CfdisDelEjercicioAsync take the same moduloAdd and anio; only the
    /// list call also takes dato.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> CfdisDelEjercicioTotalAsync(string ce, string dt, string moduloAdd, int anio, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisDelEjercicioTotalAsync(ce, dt, moduloAdd, anio);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CfdisDelEjercicioAsync(string ce, string dt, string moduloAdd, int anio, int dato, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.CfdisDelEjercicioAsync(ce, dt, moduloAdd, anio, dato);
    }

    /// <summary>
    /// Forwards only ce, dt and moduloAdd to AuditoriaContableDatos and returns its int.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> MarcarCanceladoEnAddAsync(string ce, string dt, string moduloAdd, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.MarcarCanceladoEnAddAsync(ce, dt, moduloAdd);
    }

    /// <summary>
    /// Hands the configuration, the AI service and the logger straight to ExpedienteFiscalServicio,
    /// which returns two strings and an optional date; archivo is not checked here before the call.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<string, string, System.Nullable<System.DateTime>>> ValidarDocumentoAsync(string ce, string dt, string archivo, Microsoft.Extensions.Configuration.IConfiguration configuracion, EnlaceComercialPro.Services.IAIService ai, Microsoft.Extensions.Logging.ILogger log, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Servicios.ExpedienteFiscalServicio.ValidarDocumentoAsync(ce, dt, archivo, configuracion, ai, log);
    }

    /// <summary>
    /// DocumentoDelPeriodoAsync, EliminarDocumentoAsync, EstatusGuardadoAsync and
    /// ActualizarEstatusAsync take the same key of ce, entidadId, mes, aplica and clave, without
    /// dt, so work on one document passes identical values to each.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IDictionary<string, object>> DocumentoDelPeriodoAsync(string ce, int entidadId, int mes, int aplica, string clave, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.DocumentoDelPeriodoAsync(ce, entidadId, mes, aplica, clave);
    }

    /// <summary>
    /// Returns the int from ExpedienteFiscalDatos.EliminarDocumentoAsync unchanged, with no
    /// transaction opened here.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> EliminarDocumentoAsync(string ce, int entidadId, int mes, int aplica, string clave, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.EliminarDocumentoAsync(ce, entidadId, mes, aplica, clave);
    }

    /// <summary>
    /// Returns a pair of strings, the same types ActualizarEstatusAsync takes as estatus and dia
    /// alongside the shared key.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<string, string>> EstatusGuardadoAsync(string ce, int entidadId, int mes, int aplica, string clave, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.EstatusGuardadoAsync(ce, entidadId, mes, aplica, clave);
    }

    internal static System.Threading.Tasks.Task<int> ActualizarEstatusAsync(string ce, int entidadId, int mes, int aplica, string clave, string estatus, string dia, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.ActualizarEstatusAsync(ce, entidadId, mes, aplica, clave, estatus, dia);
    }

    /// <summary>
    /// activo is a nullable int passed through as is, so a null reaches the target rather than
    /// being replaced by a default here; n is forwarded unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> CumplimientoProveedoresAsync(string ce, int n, System.Nullable<int> activo, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.CumplimientoProveedoresAsync(ce, n, activo);
    }

    /// <summary>
    /// The argument order here is entidadId, aplica, ano, which differs from the period key's
    /// entidadId, mes, aplica.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> ExpedienteMensualAsync(string ce, int entidadId, int aplica, int ano, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.ExpedienteMensualAsync(ce, entidadId, aplica, ano);
    }

    /// <summary>
    /// The claves array is a reference type, so the target receives the caller's array rather than
    /// a copy.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, string>> LeerConfiguracionAsync(string ce, string[] claves, int cual)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionEcpDatos.LeerAsync(ce, claves);
    }

    /// <summary>
    /// cual 1 goes to the payroll call TarjetasIncapacidadDatos.BorrarSiNoPagadaAsync, and any
    /// other value goes to ExpedienteFiscalDatos.EntidadExisteAsync. Both receive empresaId and
    /// return bool, so only an exact 1 reaches the payroll target.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> EntidadOTarjetaAsync(string ce, int empresaId, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Nomina.Datos.TarjetasIncapacidadDatos.BorrarSiNoPagadaAsync(ce, empresaId);
            default: return SynoBex.Modulos.Contabilidad.Datos.ExpedienteFiscalDatos.EntidadExisteAsync(ce, empresaId);
        }
    }

    /// <summary>
    /// This and the following received-XML calls take an open SqlConnection instead of ce, so
    /// several steps can share one connection the caller manages.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<int, int>> ConciliarEmitidosAsync(Microsoft.Data.SqlClient.SqlConnection con, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.ConciliarEmitidosAsync(con);
    }

    /// <summary>
    /// Looks up by the fileGuid string and returns a bool with a string; RegistroCfdiAsync takes
    /// the same fileGuid.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string>> XmlFileNameAsync(Microsoft.Data.SqlClient.SqlConnection con, string fileGuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.XmlFileNameAsync(con, fileGuid);
    }

    /// <summary>
    /// ut and contIni are forwarded unchanged; the result pairs the rows with an int.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<System.Collections.Generic.IEnumerable<object>, int>> RecibidosAsync(string ce, string dt, int ut, int contIni, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.RecibidosAsync(ce, dt, ut, contIni);
    }

    /// <summary>
    /// Takes the raw xmlText together with fileGuid and fileName; fileGuid is the same string that
    /// XmlFileNameAsync and RegistroCfdiAsync receive.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> ImportarDesdeAddAsync(Microsoft.Data.SqlClient.SqlConnection con, string xmlText, string fileGuid, string fileName, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.ImportarDesdeAddAsync(con, xmlText, fileGuid, fileName);
    }

    /// <summary>
    /// Returns a long, the type InsertarCfdiCarpetaAsync expects for propioId.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> EmpresaPropiaIdAsync(Microsoft.Data.SqlClient.SqlConnection con, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.EmpresaPropiaIdAsync(con);
    }

    /// <summary>
    /// Synchronous: takes both the parsed XDocument and its source text. The second item of the
    /// returned pair is the CfdiCarpeta type that InsertarCfdiCarpetaAsync accepts.
    /// </summary>
    internal static System.ValueTuple<EnlaceComercialPro.Modulos.Contabilidad.Servicios.LecturaCfdiCarpeta, EnlaceComercialPro.Modulos.Contabilidad.Servicios.CfdiCarpeta> LeerCfdiCarpeta(System.Xml.Linq.XDocument doc, string xmlText, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Servicios.CfdiCarpetaLector.Leer(doc, xmlText);
    }

    /// <summary>
    /// Returns a plain Task with no result, so completion is the only signal the caller gets.
    /// </summary>
    internal static System.Threading.Tasks.Task InsertarCfdiCarpetaAsync(Microsoft.Data.SqlClient.SqlConnection con, EnlaceComercialPro.Modulos.Contabilidad.Servicios.CfdiCarpeta lec, long propioId, string fileGuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.InsertarCfdiCarpetaAsync(con, lec, propioId, fileGuid);
    }

    /// <summary>
    /// The record comes back typed as object, so callers must cast or inspect it.
    /// </summary>
    internal static System.Threading.Tasks.Task<object> RegistroCfdiAsync(Microsoft.Data.SqlClient.SqlConnection con, string fileGuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.RegistroCfdiAsync(con, fileGuid);
    }

    /// <summary>
    /// cfdiUuid is a long here, the same key PartidasCfdiAsync takes, unlike the string uuid of
    /// FacturaPorUuidAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> DocumentoVivoAsync(Microsoft.Data.SqlClient.SqlConnection con, long cfdiUuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.DocumentoVivoAsync(con, cfdiUuid);
    }

    /// <summary>
    /// Synchronous; texto, origen, dt and ce are four strings forwarded by position, so their order
    /// must match CompraDesdeCfdi.ValidarRegistro.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Contabilidad.Servicios.RechazoCompraCfdi ValidarRegistroCompra(string texto, string origen, string dt, string ce, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.ValidarRegistro(texto, origen, dt, ce);
    }

    /// <summary>
    /// AplicarXmlCompra, AplicarPartidasCompra and ValidarCompra all take a CompraCfdi, and the XML
    /// and validation steps return RechazoCompraCfdi.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Contabilidad.Servicios.RechazoCompraCfdi AplicarXmlCompra(System.Xml.Linq.XDocument doc, string origen, string dt, EnlaceComercialPro.Modulos.Contabilidad.Servicios.CompraCfdi cmp, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.AplicarXml(doc, origen, dt, cmp);
    }

    /// <summary>
    /// Returns a List of PartidaCfdiSat, which AplicarPartidasCompra accepts as an IEnumerable.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Contabilidad.Servicios.PartidaCfdiSat>> PartidasCfdiAsync(Microsoft.Data.SqlClient.SqlConnection con, long cfdiUuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.PartidasCfdiAsync(con, cfdiUuid);
    }

    /// <summary>
    /// Returns nothing, so the caller receives no result from CompraDesdeCfdi.AplicarPartidas.
    /// </summary>
    internal static void AplicarPartidasCompra(System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Contabilidad.Servicios.PartidaCfdiSat> partidas, EnlaceComercialPro.Modulos.Contabilidad.Servicios.CompraCfdi cmp, int cual)
    {
        SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.AplicarPartidas(partidas, cmp);
    }

    /// <summary>
    /// Returns RechazoCompraCfdi, like ValidarRegistroCompra and AplicarXmlCompra.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Contabilidad.Servicios.RechazoCompraCfdi ValidarCompra(EnlaceComercialPro.Modulos.Contabilidad.Servicios.CompraCfdi cmp, int cual)
    {
        return SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.Validar(cmp);
    }

    /// <summary>
    /// tabla is a string forwarded as is, together with metaId.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> LigarDocumentoAsync(Microsoft.Data.SqlClient.SqlConnection con, string tabla, long metaId, int cual)
    {
        return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.LigarDocumentoAsync(con, tabla, metaId);
    }

    /// <summary>
    /// BeId and Texto read a JsonElement row synchronously; JsonElement is a struct, so the row is
    /// passed by value.
    /// </summary>
    internal static long BeId(System.Text.Json.JsonElement fila, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.BeId(fila);
    }

    internal static string Texto(System.Text.Json.JsonElement fila, string campo, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.Texto(fila, campo);
    }

    /// <summary>
    /// Works through the ce string, unlike ExistenteConRfcAsync, which uses a connection the caller
    /// supplies; both return ProveedorConRfc.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Compras.Modelos.ProveedorConRfc> OtroConRfcAsync(string ce, long id, string rfc, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ProveedoresSdkDatos.OtroConRfcAsync(ce, id, rfc);
    }

    /// <summary>
    /// cual 1 builds MsgYaExiste and any other value builds MsgOtroConRfc, both from the same ce,
    /// rfc and id.
    /// </summary>
    internal static string MensajeRfc(string ce, string rfc, long id, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.MsgYaExiste(ce, rfc, id);
            default: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.MsgOtroConRfc(ce, rfc, id);
        }
    }

    /// <summary>
    /// Synchronous bool built from id, estatus and revisarDuplicado.
    /// </summary>
    internal static bool RevisaDuplicadoAlta(long id, string estatus, bool revisarDuplicado, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.RevisaDuplicadoAlta(id, estatus, revisarDuplicado);
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Compras.Modelos.ProveedorConRfc> ExistenteConRfcAsync(Microsoft.Data.SqlClient.SqlConnection con, string rfc, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ProveedoresSdkDatos.ExistenteConRfcAsync(con, rfc);
    }

    /// <summary>
    /// Takes a quantity, a unit, the insumo, a string-keyed unit table of (Ml, TbConocida) pairs
    /// and a PrecioInsumo of the type ResolverPrecio returns. The resulting LineaCosto is the
    /// element type Totalizar takes as a list.
    /// </summary>
    internal static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.LineaCosto CostoLinea(decimal cantidad, string unidad, string insumo, System.Collections.Generic.IReadOnlyDictionary<string, (decimal Ml, bool TbConocida)> unidades, SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.PrecioInsumo precio, int cual)
    {
        return SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.CostoLinea(cantidad, unidad, insumo, unidades, precio);
    }

    /// <summary>
    /// The connection parameter is named ce here but is a SqlConnection; it goes to RecetarioMotor
    /// with tx and the product ids, and the result is a dictionary keyed by int.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<int, EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RecetarioMotor.ProveedorProducto>> ProveedoresRecetaAsync(Microsoft.Data.SqlClient.SqlConnection ce, System.Collections.Generic.IReadOnlyCollection<int> productoIds, Microsoft.Data.SqlClient.SqlTransaction tx, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RecetarioMotor.ProveedoresAsync(ce, productoIds, tx);
    }

    /// <summary>
    /// Forwards eight positional arguments: a preferred price with no unit, three price/unit pairs
    /// (sugerido, catálogo, maestro) and the perecedero flag. All prices are decimal? and all units
    /// are strings, so swapping two pairs still compiles.
    /// </summary>
    internal static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.PrecioInsumo ResolverPrecio(System.Nullable<decimal> pPreferente, System.Nullable<decimal> pSugerido, string uSugerido, System.Nullable<decimal> pCatalogo, string uCatalogo, System.Nullable<decimal> pMaestro, string uMaestro, bool perecedero, int cual)
    {
        return SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.ResolverPrecio(pPreferente, pSugerido, uSugerido, pCatalogo, uCatalogo, pMaestro, uMaestro, perecedero);
    }

    /// <summary>
    /// rendimiento is an int forwarded unchanged with the line list.
    /// </summary>
    internal static SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.CostoReceta Totalizar(System.Collections.Generic.IReadOnlyList<SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.LineaCosto> lineas, int rendimiento, int cual)
    {
        return SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.Totalizar(lineas, rendimiento);
    }

    /// <summary>
    /// cual 1 applies RequisicionReglas.PorGenerar and any other value applies Convertible to the
    /// same RecReqLinRow.
    /// </summary>
    internal static bool ReglaLinea(EnlaceComercialPro.Modulos.Compras.Modelos.RecReqLinRow l, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RequisicionReglas.PorGenerar(l);
            default: return EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RequisicionReglas.Convertible(l);
        }
    }

    /// <summary>
    /// Compares a and b with RespuestaProveedorSdk's == operator and calls no other module, so what
    /// counts as equal follows that type's operator.
    /// </summary>
    internal static bool MismaRespuesta(EnlaceComercialPro.Modulos.Compras.Modelos.RespuestaProveedorSdk a, EnlaceComercialPro.Modulos.Compras.Modelos.RespuestaProveedorSdk b, int cual)
    {
        return a == b;
    }

    /// <summary>
    /// Twelve values are forwarded in order with the caller's transaction. cost is decimal here,
    /// while UpsertPrecioProveedorAsync takes a double cost.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> UpsertMetaYHistTxAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long metaId, long supplierId, decimal cost, System.Nullable<double> delMinimo, System.Nullable<System.DateTime> deFecha, string nombreIsr, System.Nullable<decimal> ivaTasa, string uam, string meProv, string statusIntelisis, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPreciosDatos.UpsertMetaYHistTxAsync(con, tx, metaId, supplierId, cost, delMinimo, deFecha, nombreIsr, ivaTasa, uam, meProv, statusIntelisis);
    }

    /// <summary>
    /// Takes a connection along with ce and dt; desde and dato are optional dates, pagina and tops
    /// are forwarded unchanged, and the result pairs an int with rows.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<int, System.Collections.Generic.IEnumerable<object>>> ConciliacionAsync(System.Data.IDbConnection con, string ce, string dt, string origen, string device, string deviceName, System.Nullable<System.DateTime> desde, System.Nullable<System.DateTime> dato, int pagina, int tops, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAddDatos.ConciliacionAsync(con, ce, dt, origen, device, deviceName, desde, dato, pagina, tops);
    }

    /// <summary>
    /// The selector is named cualIgual: 1 calls IgualarTotalAsync and any other value calls
    /// AjustarImportesAsync. subtotal, iva and total are all decimals passed in the order subtotal,
    /// iva, requisicionId, total, so swapping two would compile and send wrong amounts.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> CuadrarImportesAsync(System.Data.IDbConnection con, decimal subtotal, decimal iva, long requisicionId, decimal total, int cualIgual)
    {
        switch (cualIgual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCadenaDatos.IgualarTotalAsync(con, subtotal, iva, requisicionId, total);
            default: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCadenaDatos.AjustarImportesAsync(con, subtotal, iva, requisicionId, total);
        }
    }

    /// <summary>
    /// Example: cual 1 gives CatalogoPreciosAsync, 2 ClientesAsync, 3 PlantasAsync and 4
    /// SucursalesAsync; 5, 0 or 7 all reach AlmacenesAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> CatalogoAsync(System.Data.IDbConnection con, string ce, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPreciosDatos.CatalogoPreciosAsync(con, ce);
            case 2: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPlantaDatos.ClientesAsync(con, ce);
            case 3: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPlantaDatos.PlantasAsync(con, ce);
            case 4: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPlantaDatos.SucursalesAsync(con, ce);
            default: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPlantaDatos.AlmacenesAsync(con, ce);
        }
    }

    /// <summary>
    /// Takes an empresaId and returns a long, the type UpsertPrecioProveedorAsync and
    /// RequisitoProveedorAsync take as supplierId.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> SupplierIdAsync(System.Data.IDbConnection con, long empresaId, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPreciosDatos.SupplierIdAsync(con, empresaId);
    }

    /// <summary>
    /// Returns a double? read within the caller's transaction tx.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Nullable<double>> CostoActualAsync(System.Data.IDbConnection con, long id, long empresaGrupo, System.Data.IDbTransaction tx, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPreciosDatos.CostoActualAsync(con, id, empresaGrupo, tx);
    }

    internal static System.Threading.Tasks.Task UpsertPrecioProveedorAsync(System.Data.IDbConnection con, long empresaId, long supplierId, double cost, string nombreIsr, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPreciosDatos.UpsertPrecioProveedorAsync(con, empresaId, supplierId, cost, nombreIsr);
    }

    /// <summary>
    /// idDocumento may be null and is passed through unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> LigarOcPlantaAsync(System.Data.IDbConnection con, long empresaId, int ocAdd, string plOc, System.Nullable<int> idDocumento, string crea, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasPlantaDatos.LigarOcPlantaAsync(con, empresaId, ocAdd, plOc, idDocumento, crea);
    }

    /// <summary>
    /// MarcarPendienteSegundaAsync and MarcarCompraAutorizadaAsync take the same id, fechaOrigen,
    /// monto, razon and puesto; the second adds garante, porReglaCc and usuario.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> MarcarPendienteSegundaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long id, System.DateTime fechaOrigen, decimal monto, string razon, string puesto, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.MarcarPendienteSegundaAsync(con, tx, id, fechaOrigen, monto, razon, puesto);
    }

    /// <summary>
    /// Returns a long?, so a null from the target reaches the caller unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Nullable<long>> AgendaVivaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long id, long empresaGrupo, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.AgendaVivaAsync(con, tx, id, empresaGrupo);
    }

    internal static System.Threading.Tasks.Task<long> InsertarAgendaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long idAutBaja, System.DateTime fecha, decimal monto, decimal anticipo, long usuarioId, System.DateTime concepto, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.InsertarAgendaAsync(con, tx, idAutBaja, fecha, monto, anticipo, usuarioId, concepto);
    }

    internal static System.Threading.Tasks.Task<int> ActualizarAgendaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long idCxp, System.DateTime fecha, decimal monto, decimal anticipo, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.ActualizarAgendaAsync(con, tx, idCxp, fecha, monto, anticipo);
    }

    /// <summary>
    /// Returns a List&lt;long&gt; of the same type SuprimirAgendasAsync takes as idsCxp; both run
    /// in the caller's tx.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<long>> OtrasAgendasVivasAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long idActual, long empresaGrupo, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.OtrasAgendasVivasAsync(con, tx, idActual, empresaGrupo);
    }

    internal static System.Threading.Tasks.Task<int> SuprimirAgendasAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, System.Collections.Generic.List<long> idsCxp, long idAutBaja, long usuarioId, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.SuprimirAgendasAsync(con, tx, idsCxp, idAutBaja, usuarioId);
    }

    /// <summary>
    /// Calls ComprasAutorizacionDatos.MarcarAutorizadaAsync, while MarcarRequisicionAutorizadaAsync
    /// calls the same-named method of ComprasRequisicionesDatos, so the two wrappers are not
    /// interchangeable.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> MarcarCompraAutorizadaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, long id, System.DateTime fechaOrigen, decimal monto, string razon, string puesto, long garante, bool porReglaCc, string usuario, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.MarcarAutorizadaAsync(con, tx, id, fechaOrigen, monto, razon, puesto, garante, porReglaCc, usuario);
    }

    /// <summary>
    /// id is an int here and in the other requisition calls, while the purchase authorization calls
    /// use long ids.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<int, string, System.Nullable<int>>> CabeceraAutorizarAsync(System.Data.IDbConnection con, int id, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.CabeceraAutorizarAsync(con, id);
    }

    /// <summary>
    /// cual 1 calls LineasConvertirAsync and any other value calls LineasDetalleAsync; both return
    /// RecReqLinRow lists, the type ReglaLinea and MotivoSinComprables accept.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Compras.Modelos.RecReqLinRow>> LineasRequisicionAsync(System.Data.IDbConnection con, int id, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.LineasConvertirAsync(con, id);
            default: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.LineasDetalleAsync(con, id);
        }
    }

    /// <summary>
    /// Returns the string from RequisicionReglas.MotivoSinComprables for the given lines.
    /// </summary>
    internal static string MotivoSinComprables(System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Compras.Modelos.RecReqLinRow> lineas, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RequisicionReglas.MotivoSinComprables(lineas);
    }

    /// <summary>
    /// Loads the RecetarioMotor on the caller's connection and transaction.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RecetarioMotor> CargarRecetarioAsync(Microsoft.Data.SqlClient.SqlConnection con, Microsoft.Data.SqlClient.SqlTransaction tx, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.RecetarioMotor.CargarAsync(con, tx);
    }

    /// <summary>
    /// Returns (int, int) pairs for the requisition id.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<System.ValueTuple<int, int>>> DetalleMenuAsync(System.Data.IDbConnection con, int id, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.DetalleMenuAsync(con, id);
    }

    internal static System.Threading.Tasks.Task<int> MarcarRequisicionAutorizadaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, int id, string usuario, string motivo, decimal importe, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.MarcarAutorizadaAsync(con, tx, id, usuario, motivo, importe);
    }

    /// <summary>
    /// foto is typed object and is passed through without checks.
    /// </summary>
    internal static System.Threading.Tasks.Task GuardarFotoAutorizacionAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, int id, object foto, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.GuardarFotoAutorizacionAsync(con, tx, id, foto);
    }

    /// <summary>
    /// cual 1 calls RecetarioMenusDatos.UltimaRequisicionBloqueadaAsync and any other value
    /// ComprasRequisicionesDatos.CabeceraBloqueadaAsync. Both take con, tx and id and return (int,
    /// string), so the result type does not show which target answered.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<int, string>> CabeceraBloqueadaAsync(System.Data.IDbConnection con, System.Data.IDbTransaction tx, int id, int cual)
    {
        switch (cual)
        {
            case 1: return EnlaceComercialPro.Modulos.Compras.Datos.RecetarioMenusDatos.UltimaRequisicionBloqueadaAsync(con, tx, id);
            default: return EnlaceComercialPro.Modulos.Compras.Datos.ComprasRequisicionesDatos.CabeceraBloqueadaAsync(con, tx, id);
        }
    }

    /// <summary>
    /// ce, dt, proveedor and fv are four string filters passed by position after the connection.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Compras.Modelos.CxpFila>> DocumentosConSaldoAsync(System.Data.IDbConnection con, string ce, string dt, string proveedor, string fv, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCxpDatos.DocumentosConSaldoAsync(con, ce, dt, proveedor, fv);
    }

    /// <summary>
    /// Looks up by the string uuid and returns the row typed as object.
    /// </summary>
    internal static System.Threading.Tasks.Task<object> FacturaPorUuidAsync(System.Data.IDbConnection con, string ce, string uuid, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRecibidoDatos.FacturaPorUuidAsync(con, ce, uuid);
    }

    /// <summary>
    /// Takes no filter and returns the full ConfigClaveValor list.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Compras.Modelos.ConfigClaveValor>> ConfiguracionCfdiAsync(System.Data.IDbConnection con, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRequisitosDatos.ConfiguracionAsync(con);
    }

    /// <summary>
    /// Keyed by the long supplierId, the same type SupplierIdAsync returns.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Compras.Modelos.CfdiRequisitoProveedorFila> RequisitoProveedorAsync(System.Data.IDbConnection con, long supplierId, int cual)
    {
        return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCfdiRequisitosDatos.DelProveedorAsync(con, supplierId);
    }
}
