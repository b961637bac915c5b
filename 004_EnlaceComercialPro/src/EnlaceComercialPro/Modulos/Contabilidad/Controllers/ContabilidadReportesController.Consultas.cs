/*
 * Piece of ContabilidadReportesController written from its callers: the query helpers the report
 * actions name, joined to the accounting readers that stand under other names in
 * ReportesContablesDatos and AuditoriaContableDatos, and the SAT status lookup joined to
 * SatConsultaCfdi.
 */
using EnlaceComercialPro.Modulos.Contabilidad.Datos;
using EnlaceComercialPro.Services.Fiscal;

namespace EnlaceComercialPro.Modulos.Contabilidad.Controllers;

public partial class ContabilidadReportesController
{
    /// <summary>
    /// Both this helper and ResolverEjercicioAsync below forward to the same fiscal-year lookup,
    /// and callers such as LibroMayor read a result of zero or less as no fiscal year for that
    /// year.
    /// </summary>
    private static Task<int> EjercicioDeAnioAsync(string cs, string db, int anio) => ReportesContablesDatos.EjercicioIdAsync(cs, db, anio);
    private static Task<int> ResolverEjercicioAsync(string cs, string db, int anio) => ReportesContablesDatos.EjercicioIdAsync(cs, db, anio);
    /// <summary>
    /// A null result means the code is not in the catalog. LibroMayorDetalle answers ok=false in
    /// that case and otherwise reads NA, DESCRIPCION, CODIGO, NOMBRE and AFECTABLE from the row.
    /// </summary>
    private static Task<IDictionary<string, object?>?> CuentaPorCodigoAsync(string cs, string db, string codigo) => ReportesContablesDatos.CuentaAsync(cs, db, codigo);
    /// <summary>
    /// idCuenta is the row's NA value, not the account code. The balance returned for the fiscal
    /// year and delMes seeds the running balance of the ledger detail.
    /// </summary>
    private static Task<double> CalcularSaldoInicialAsync(string cs, string db, int idCuenta, int ej, int delMes) => ReportesContablesDatos.SaldoInicialCuentaAsync(cs, db, idCuenta, ej, delMes);
    /// <summary>
    /// Movements are filtered by calendar year while the opening balance uses the fiscal-year code,
    /// so callers pass both anio and ej.
    /// </summary>
    private static Task<List<object>> MovimientosCuentaAsync(string cs, string db, int idCuenta, int anio, int delMes, int alMes) => ReportesContablesDatos.MovimientosCuentaAsync(cs, db, idCuenta, anio, delMes, alMes);
    /// <summary>
    /// AdvertenciaDescuadreAsync skips the totals query when this count is zero or less.
    /// </summary>
    private static Task<int> ContarPolizasAsync(string cs, string db, int ej, int pIni, int pFin) => ReportesContablesDatos.PolizasDelPortalAsync(cs, db, ej, pIni, pFin);
    /// <summary>
    /// Totals come back as decimal, so the 0.01m tolerance in AdvertenciaDescuadreAsync compares
    /// them without floating-point rounding.
    /// </summary>
    private static Task<(decimal cargos, decimal creditos)> TotalesPolizasAsync(string cs, string db, int anio, int ej, int pIni, int pFin) => ReportesContablesDatos.CargosSaldosVsMovimientosAsync(cs, db, anio, ej, pIni, pFin);
    /// <summary>
    /// LibroMayor reads Debe, Haber, CODIGO and NOMBRE from each returned row.
    /// </summary>
    private static Task<List<object>> CuentasSinMovimientoAsync(string cs, string db, int ej, int mes) => AuditoriaContableDatos.SaldosSinMovimientoAsync(cs, db, ej, mes);
    /// <summary>
    /// LibroMayor passes the RFC from EmpresaContableAsync and checks the returned name with
    /// DbNameOk before using it.
    /// </summary>
    private static Task<string> AddDbAsync(string cs, string rfc) => AuditoriaContableDatos.AddDeEmpresaAsync(cs, rfc);
    /// <summary>
    /// The query joins the accounting database with the second database, so both names must pass
    /// DbNameOk first.
    /// </summary>
    private static Task<List<object>> CfdisCanceladosConPolizaAsync(string cs, string db, string addDb, int anio) => AuditoriaContableDatos.CanceladasConPolizaAsync(cs, db, addDb, anio);
    private static Task<(double SoloBalance, double SoloER)> SaldosDescuadreAsync(string cs, string db, int ej, int mes) => AuditoriaContableDatos.CuadreDescomposicionAsync(cs, db, ej, mes);
    private static Task<List<object>> DescuadrePorSeccionAsync(string cs, string db, int ej, int mes) => AuditoriaContableDatos.CuadrePorSeccionAsync(cs, db, ej, mes);
    private static Task<List<object>> PolizasDescuadradasAsync(string cs, string db, int anio, int mes) => AuditoriaContableDatos.PolizasDescuadradasAsync(cs, db, anio, mes);
    private static Task<List<object>> DriftCuentasAsync(string cs, string db, int ej, int mes, int seg1) => AuditoriaContableDatos.DriftCuentasMayorAsync(cs, db, ej, mes, seg1);
    private static Task<List<object>> HistorialAperturasAsync(string cs, string db) => AuditoriaContableDatos.RastreoPorEjercicioAsync(cs, db);
    private static Task<List<object>> CuentasOrigenAsync(string cs, string db, int anioOrigen) => AuditoriaContableDatos.CuentasConTraspasoAlteradoAsync(cs, db, anioOrigen);
    private static Task<List<object>> HistorialCuentaAsync(string cs, string db, string codigo) => AuditoriaContableDatos.HistorialCuentaAsync(cs, db, codigo);

    /// <summary>Aviso de saldos del rango: el mismo cuadre de pólizas de AdvertenciaDescuadreAsync.</summary>
    private Task<string?> AvisoSaldosAsync(string contabDb, int anio, int ej, int pIni, int pFin) => AdvertenciaDescuadreAsync(contabDb, anio, ej, pIni, pFin);

    /// <summary>Estatus SAT de un CFDI del listado, con a lo más tantas consultas a la vez como deje el semáforo.</summary>
    private async Task<(IDictionary<string, object> d, string estado, string estatusCancel, string esCancelable, string efos)> EstadoPoliza(object item, SemaphoreSlim sem)
    {
        // The cast throws unless the listing item is a string-keyed dictionary.
        var d = (IDictionary<string, object>)item;
        // A missing key or a null value both become "", so the SAT query still runs with empty
        // RFCs or UUID.
        string Campo(string k) => d.TryGetValue(k, out var v) ? Convert.ToString(v) ?? "" : "";
        // Parsing uses NumberStyles.Any under the invariant culture, so "1,234.50" gives 1234.5.
        // If parsing fails, total stays 0 and the query runs with that amount.
        double.TryParse(Campo("total"), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out var total);
        // The wait comes before the try, so Release in finally runs only after a slot was actually
        // taken.
        await sem.WaitAsync();
        try
        {
            var r = await ConsultarEstatusFiscalAsync(Campo("emisor"), Campo("receptor"), total, Campo("uuid"));
            // The tuple does not follow the result's index order: esCancelable takes r[1] and
            // estatusCancel takes r[2].
            return (d, r[0], r[2], r[1], r[3]);
        }
        finally { sem.Release(); }
    }

    /// <summary>Clave de tipo de tercero de la DIOT.</summary>
    private static string TipoTerceroTxt(int tipo) => tipo switch
    {
        4 => "Proveedor nacional",
        5 => "Proveedor extranjero",
        15 => "Proveedor global",
        _ => "Sin clasificar",
    };

    /// <summary>Clave de tipo de operación de la DIOT.</summary>
    private static string TipoOperacionTxt(int tipo) => tipo switch
    {
        3 => "Prestación de servicios profesionales",
        6 => "Arrendamiento de inmuebles",
        85 => "Otros",
        _ => "Sin clasificar",
    };

    /// <summary>
    /// Forwards to ReportesContablesDatos under other names. ObtenerEjercicioIdAsync performs the
    /// same lookup as ContabilidadSql.EjercicioAsync.
    /// </summary>
    private static class ContabilidadQueries
    {
        public static Task<int> ObtenerEjercicioIdAsync(string cs, string db, int anio) => ReportesContablesDatos.EjercicioIdAsync(cs, db, anio);
        public static Task<List<object>> ObtenerBalanzaAsync(string cs, string db, int ej, int mes, int seg1) => ReportesContablesDatos.CuentasMayorBalanceAsync(cs, db, ej, mes, seg1);
        public static Task<double> ObtenerUtilidadPeriodoAsync(string cs, string db, int ej, int mes) => ReportesContablesDatos.UtilidadEjercicioAsync(cs, db, ej, mes);
        public static Task<List<object>> ObtenerBalanzaDetalladaAsync(string cs, string db, int ej, int delMes, int alMes, int nivel, int seg1, bool incluirOrden)
            => ReportesContablesDatos.BalanzaAsync(cs, db, ej, delMes, alMes, nivel, seg1, incluirOrden);
    }

    /// <summary>
    /// BalanzaResultados needs result rows with CE_Codigo, Tipo and Saldo, and NombresCuentasAsync
    /// needs catalog rows with CE_Codigo and CE_Nombre.
    /// </summary>
    private static class ContabilidadSql
    {
        public static Task<List<int>> AniosAsync(string cs, string db) => ReportesContablesDatos.EjerciciosAsync(cs, db);
        public static Task<int> EjercicioAsync(string cs, string db, int anio) => ReportesContablesDatos.EjercicioIdAsync(cs, db, anio);
        public static Task<List<object>> SaldosResultadosAsync(string cs, string db, int ej, int mes) => ReportesContablesDatos.CuentasResultadosAsync(cs, db, ej, mes);
        public static Task<List<object>> CatalogoCuentasAsync(string cs, string db) => ReportesContablesDatos.CatalogoCuentasAsync(cs, db);
    }

    private static class ContabilidadConsultas
    {
        /// <summary>
        /// The int argument is ignored; the whole catalog is returned.
        /// </summary>
        public static Task<List<object>> ListarCuentasAsync(string cs, string db, int _) => ReportesContablesDatos.CatalogoCuentasAsync(cs, db);
    }

    private static class DiotDatos
    {
        /// <summary>
        /// Diot reads each row dynamically, so the rows must expose rfc, nombre, tipoTercero,
        /// tipoOperacion, movs, baseImp and ivaAcreditable, with non-null int and decimal fields.
        /// </summary>
        public static Task<List<object>> Consultar(string cs, string db, int anio, int periodo) => AuditoriaContableDatos.DiotAsync(cs, db, anio, periodo);
    }
}

internal static class SatConsultaHttpExtensiones
{
    /// <summary>
    /// Forwards the arguments and the cancellation token unchanged; a null result is passed
    /// straight through to the caller.
    /// </summary>
    public static Task<EstatusCfdiSat?> ObtenerEstatusCfdiAsync(this HttpClient http, string rfcEmisor, string rfcReceptor, decimal total, string uuid, CancellationToken ct)
        => SatConsultaCfdi.ConsultarAsync(http, rfcEmisor, rfcReceptor, total, uuid, ct);
}
