internal static partial class LlamadasModulos
{
    /// <summary>
    /// Forwards fecha unchanged to ReglasReportesComercial.Anio and returns its int? as it comes
    /// back. selector is never read, so every value of it gives the same result. A null fecha
    /// reaches the callee without any check here.
    /// </summary>
    internal static int? AnioReporte(
      int? fecha,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Servicios.ReglasReportesComercial.Anio(fecha);
    }

    /// <summary>
    /// Needs the concrete SqlConnection rather than IDbConnection, so a caller holding only the
    /// interface must cast first. cantidad and anio go through without range checks, so zero,
    /// negative or null values are left to ReportesComercialDatos.TopProductosAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Facturacion.Modelos.TopProductoDto>> TopProductosAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      int cantidad,
      int? anio,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.ReportesComercialDatos.TopProductosAsync(conexion, cantidad, anio);
    }

    /// <summary>
    /// Each Comparar overload returns whatever the == operator of its parameter type yields. The
    /// overload is chosen from the static types of the two arguments, so a call with two untyped
    /// null literals does not compile: it matches every overload. Unless the body switches on it,
    /// selector has no effect.
    /// </summary>
    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Servicios.RepCabecera izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Servicios.RepCabecera derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Servicios.RepDocto izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Servicios.RepDocto derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Modelos.ResultadoAutofactura izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Modelos.ResultadoAutofactura derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Modelos.ArchivoCfdi izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Modelos.ArchivoCfdi derecha,
      int selector)
    {
      // Only selector 1 inverts the test. Every other value, including 0, 2 or -1, falls to the
      // default and returns plain equality. For two ArchivoCfdi values that == reports as equal,
      // selector 1 gives false and selector 0 gives true.
      switch (selector)
      {
        case 1:
          return izquierda != derecha;
        default:
          return izquierda == derecha;
      }
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Modelos.SolicitudEdicionFactura izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Modelos.SolicitudEdicionFactura derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Modelos.PartidaEdicion izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Modelos.PartidaEdicion derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CabeceraClon izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CabeceraClon derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CfdClon izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CfdClon derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.Sentencia izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.Sentencia derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.FiltroFacturas izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.FiltroFacturas derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.EsquemaCfd izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.EsquemaCfd derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CabeceraCambios izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.CabeceraCambios derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.PartidaFila izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.PartidaFila derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.PartidaSatFila izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.PartidaSatFila derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.Totales izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasModificarDatos.Totales derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaExistente izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaExistente derecha,
      int selector)
    {
      // Same rule as the ArchivoCfdi overload. selector 1 returns the inequality of the two
      // PolizaExistente values, and any other selector returns their equality, so selector 3
      // behaves exactly like 0.
      switch (selector)
      {
        case 1:
          return izquierda != derecha;
        default:
          return izquierda == derecha;
      }
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaNueva izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaNueva derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.FiltroCobros izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.FiltroCobros derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    /// <summary>
    /// Takes the same tipo, ejercicio and periodo as SiguienteFolioAsync below, and both forward to
    /// PagosPolizaEscrituraDatos. A caller pairing the two should hand both the same three values.
    /// The returned string is passed back untouched.
    /// </summary>
    internal static string RecursoFolio(
      int tipo,
      int ejercicio,
      int periodo,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.RecursoFolio(tipo, ejercicio, periodo);
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.PolizaNueva izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.PolizaNueva derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosTimbrarDatos.RepParaTimbrar izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosTimbrarDatos.RepParaTimbrar derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.PolizaCobroDatos.CobroInfo izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PolizaCobroDatos.CobroInfo derecha,
      int selector)
    {
      return izquierda == derecha;
    }

    /// <summary>
    /// Hands a connection string, not an open connection, to
    /// FacturasEdicionServicio.ActualizarAsync, so this wrapper opens, owns and disposes nothing.
    /// solicitud and logger pass through without a null check.
    /// </summary>
    internal static System.Threading.Tasks.Task<SynoBex.Modulos.Facturacion.Servicios.FacturasEdicionServicio.Resultado> ActualizarFacturaAsync(
      string cadenaConexion,
      EnlaceComercialPro.Modulos.Facturacion.Modelos.SolicitudEdicionFactura solicitud,
      Microsoft.Extensions.Logging.ILogger logger,
      int selector)
    {
      return SynoBex.Modulos.Facturacion.Servicios.FacturasEdicionServicio.ActualizarAsync(cadenaConexion, solicitud, logger);
    }

    /// <summary>
    /// The nullable clienteId reaches PorFoliosAsync as is, so null and a concrete id take whatever
    /// paths that method chooses. An empty folios list is also forwarded with no shortcut here.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> FacturasPorFoliosAsync(
      System.Data.IDbConnection conexion,
      System.Collections.Generic.List<string> folios,
      long? clienteId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCobranzaDatos.PorFoliosAsync(conexion, folios, clienteId);
    }

    internal static System.Threading.Tasks.Task<object> CfdAsync(
      System.Data.IDbConnection conexion,
      long documentoId,
      System.Collections.Generic.ISet<string> columnas,
      int selector)
    {
      // Three readers share one signature. selector 1 reads through
      // FacturasConsultasDatos.CfdAsync, selector 2 through FacturasConsultasDatos.CfdiSatAsync,
      // and any other value, 0 included, through FacturasClonarDatos.CfdAsync. The same
      // documentoId and columnas set go to whichever runs. The result is typed only as object, so
      // callers must know which branch they asked for to read it.
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.CfdAsync(conexion, documentoId, columnas);
        case 2:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.CfdiSatAsync(conexion, documentoId, columnas);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarDatos.CfdAsync(conexion, documentoId, columnas);
      }
    }

    /// <summary>
    /// incluir is passed as the third argument of FacturasClonarDatos.PartidasAsync. The list comes
    /// back with object items and no conversion here.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> PartidasClonAsync(
      System.Data.IDbConnection conexion,
      long documentoId,
      bool incluir,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarDatos.PartidasAsync(conexion, documentoId, incluir);
    }

    /// <summary>
    /// Runs inside the caller's transaccion, so its writes commit or roll back with the rest of
    /// that unit of work. The caller keeps ownership of both the connection and the transaction.
    /// </summary>
    internal static System.Threading.Tasks.Task CompletarCabeceraAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long documentoId,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CabeceraClon cabecera,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CompletarCabeceraAsync(conexion, transaccion, documentoId, cabecera);
    }

    /// <summary>
    /// Only builds the Sentencia from documentoId, columnas and cfd, without touching any
    /// connection. Running it is a separate step through EjecutarSentenciaAsync.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.Sentencia ArmarInsertarCfd(
      long documentoId,
      System.Collections.Generic.HashSet<string> columnas,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CfdClon cfd,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.ArmarInsertarCfd(documentoId, columnas, cfd);
    }

    /// <summary>
    /// Pairs with ArmarInsertarCfd above: that method builds the Sentencia, and this one executes
    /// it on the given connection and transaction. The callee's int is returned unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> EjecutarSentenciaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.Sentencia sentencia,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.EjecutarAsync(conexion, transaccion, sentencia);
    }

    /// <summary>
    /// Takes the same documentoId, columnas and CfdClon as ArmarInsertarCfd, but goes straight to
    /// FacturasClonarCamposDatos.CompletarCfdAsync under the transaction instead of returning a
    /// Sentencia to run later.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> CompletarCfdAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long documentoId,
      System.Collections.Generic.HashSet<string> columnas,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CfdClon cfd,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.CompletarCfdAsync(conexion, transaccion, documentoId, columnas, cfd);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> PartidasAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long id,
      int selector)
    {
      // The single id means something different in each branch. selector 1 passes it to
      // PagosPolizaEscrituraDatos.FacturasDelCobroAsync, and every other value passes it to
      // FacturasClonarCamposDatos.PartidasAsync. A wrong selector sends the id to the other reader
      // without any error raised here.
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.FacturasDelCobroAsync(conexion, transaccion, id);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasClonarCamposDatos.PartidasAsync(conexion, transaccion, id);
      }
    }

    /// <summary>
    /// Like TopProductosAsync, this requires the SqlClient connection and transaction types. The
    /// alias reaches ContabilidadPolizaHelpers untouched, and the returned string is handed back as
    /// is.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> FiltroFacturaClienteSqlAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      string alias,
      Microsoft.Data.SqlClient.SqlTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Services.Contabilidad.ContabilidadPolizaHelpers.FiltroFacturaClienteSqlAsync(conexion, alias, transaccion);
    }

    /// <summary>
    /// dias, limite and filtro pass in order to FacturasResyncDatos.PendientesAsync. No bound is
    /// applied here, so a zero or negative limite is left to the callee.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<long>> PendientesResyncAsync(
      System.Data.IDbConnection conexion,
      int dias,
      int limite,
      string filtro,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasResyncDatos.PendientesAsync(conexion, dias, limite, filtro);
    }

    internal static System.Threading.Tasks.Task<int> ConsultaPorTextoAsync(
      System.Data.IDbConnection conexion,
      long id,
      string texto,
      int selector)
    {
      // Four readers share the (conexion, id, texto) shape and an int result: selector 1
      // LigarCfdiAFacturaAsync, 2 ProductoPorHomologacionAsync, 3
      // PortalProveedorDatos.CargasConUuidAsync, and any other value
      // FacturasResyncDatos.EsDeFacturaDeVentaAsync. What the int means depends on the branch.
      // Selector 0 and selector 4 both run the default.
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCadenaDatos.LigarCfdiAFacturaAsync(conexion, id, texto);
        case 2:
          return EnlaceComercialPro.Modulos.Compras.Datos.ComprasCadenaDatos.ProductoPorHomologacionAsync(conexion, id, texto);
        case 3:
          return EnlaceComercialPro.Modulos.Compras.Datos.PortalProveedorDatos.CargasConUuidAsync(conexion, id, texto);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasResyncDatos.EsDeFacturaDeVentaAsync(conexion, id, texto);
      }
    }

    /// <summary>
    /// The list returned has exactly the element type DefinicionVentaPorOmision accepts. The two
    /// can therefore be chained: read the definitions here, then pick the default one there.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaVentaReglas.Definicion>> DefinicionesVivasAsync(
      System.Data.IDbConnection conexion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.DefinicionesVivasAsync(conexion);
    }

    /// <summary>
    /// Returns the int? from PolizaVentaReglas as is, so a null result gets no fallback here. An
    /// empty sequence is forwarded without a check.
    /// </summary>
    internal static int? DefinicionVentaPorOmision(
      System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaVentaReglas.Definicion> definiciones,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaVentaReglas.DefinicionVentaPorOmision(definiciones);
    }

    /// <summary>
    /// This and ObtenerDefinitionMetaAsync take definicionId first and the transaction last.
    /// PolizaExistenteFacturaAsync instead puts the transaction second, so watch argument order
    /// when switching between them.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Services.Contabilidad.ContabilidadPolizaHelpers.DefinicionPolizaInfo> ObtenerDefinicionAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      int definicionId,
      Microsoft.Data.SqlClient.SqlTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Services.Contabilidad.ContabilidadPolizaHelpers.ObtenerDefinicionAsync(conexion, definicionId, transaccion);
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaDefinitionMeta> ObtenerDefinitionMetaAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      int definicionId,
      Microsoft.Data.SqlClient.SqlTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Services.PolizaDefinitionEngine.ObtenerDefinitionMetaAsync(conexion, definicionId, transaccion);
    }

    /// <summary>
    /// Returns the same FacturasPolizaDatos.PolizaExistente type as PolizaExistenteCobroAsync, so
    /// the PolizaExistente overload of Comparar applies to both results. This one reads by
    /// documentoId through FacturasPolizaDatos with the transaction second. The cobro variant reads
    /// through PagosContabilidadDatos with the transaction last.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaExistente> PolizaExistenteFacturaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long documentoId,
      int definicionId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaExistenteAsync(conexion, transaccion, documentoId, definicionId);
    }

    internal static System.Threading.Tasks.Task<object> DocumentoAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long documentoId,
      string texto,
      int selector)
    {
      // selector 1 reads FacturaParaAutorizarAsync and selector 2 FacturaSaldoAsync, both from
      // ComprasAutorizacionDatos. Any other value reads FacturasPolizaDatos.DocumentoAsync. All
      // three receive the same transaction, documentoId and texto and return object.
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.FacturaParaAutorizarAsync(conexion, transaccion, documentoId, texto);
        case 2:
          return EnlaceComercialPro.Modulos.Compras.Datos.ComprasAutorizacionDatos.FacturaSaldoAsync(conexion, transaccion, documentoId, texto);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.DocumentoAsync(conexion, transaccion, documentoId, texto);
      }
    }

    /// <summary>
    /// The PolizaLinea list returned has the type ValidarCuadre takes as its first argument, so the
    /// lines generated here can be checked there directly.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaLinea>> GenerarLineasAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      long documentoId,
      int definicionId,
      Microsoft.Data.SqlClient.SqlTransaction transaccion,
      string texto,
      int selector)
    {
      return EnlaceComercialPro.Services.PolizaDefinitionEngine.GenerarLineasAsync(conexion, documentoId, definicionId, transaccion, texto);
    }

    /// <summary>
    /// Returns nothing and catches nothing, so a failed check reaches the caller only through
    /// whatever ValidarCuadre itself raises.
    /// </summary>
    internal static void ValidarCuadre(
      System.Collections.Generic.List<EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaLinea> lineas,
      EnlaceComercialPro.Services.PolizaDefinitionEngine.PolizaLinea linea,
      int selector)
    {
      EnlaceComercialPro.Services.PolizaDefinitionEngine.ValidarCuadre(lineas, linea);
    }

    /// <summary>
    /// Runs on the caller's transaction, so the folio it returns is read inside the same unit of
    /// work as the inserts done with that transaction. The long is returned unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> SiguienteFolioAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      int tipo,
      int ejercicio,
      int periodo,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.SiguienteFolioAsync(conexion, transaccion, tipo, ejercicio, periodo);
    }

    /// <summary>
    /// This PolizaNueva is the FacturasPolizaDatos type. It is distinct from the
    /// PagosPolizaEscrituraDatos.PolizaNueva taken by InsertarPolizaCobroAsync even though the
    /// names match. The long result is the callee's, unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> InsertarPolizaFacturaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaNueva poliza,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.InsertarPolizaAsync(conexion, transaccion, poliza);
    }

    /// <summary>
    /// All sixteen values go to FacturasPolizaDatos.InsertarMovimientoAsync by position, in exactly
    /// this order. Neighbours share types: four strings, two decimals, two doubles and two longs.
    /// Swapping two of them in either signature still compiles but silently stores the wrong value.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> InsertarMovimientoFacturaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long polizaId,
      string texto1,
      string texto2,
      string texto3,
      string texto4,
      decimal importe1,
      decimal importe2,
      double valor1,
      double valor2,
      string texto5,
      double valor3,
      long id1,
      long id2,
      string texto6,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.InsertarMovimientoAsync(conexion, transaccion, polizaId, texto1, texto2, texto3, texto4, importe1, importe2, valor1, valor2, texto5, valor3, id1, id2, texto6);
    }

    /// <summary>
    /// Forwards to PagosPolizaEscrituraDatos.InsertarComprobanteAsync with polizaId first and
    /// documentoId second. Both are longs, so reversing them at a call site still compiles.
    /// </summary>
    internal static System.Threading.Tasks.Task InsertarComprobanteAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long polizaId,
      long documentoId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.InsertarComprobanteAsync(conexion, transaccion, polizaId, documentoId);
    }

    /// <summary>
    /// Takes a connection string and no transaction, so this call does not hand the caller's
    /// transaccion to PolizaCrossDbSync. The CrossDbSyncResult comes back unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Contabilidad.Servicios.CrossDbSyncResult> SincronizarPolizaAsync(
      string cadenaConexion,
      long polizaId,
      Microsoft.Extensions.Logging.ILogger logger,
      string texto,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Contabilidad.Servicios.PolizaCrossDbSync.SincronizarAsync(cadenaConexion, polizaId, logger, texto);
    }

    /// <summary>
    /// The three strings and the exito flag are forwarded in order. This call takes no transaction
    /// parameter.
    /// </summary>
    internal static System.Threading.Tasks.Task RegistrarEnvioAsync(
      System.Data.IDbConnection conexion,
      long documentoId,
      string texto1,
      string texto2,
      string texto3,
      bool exito,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasEmailDatos.RegistrarEnvioAsync(conexion, documentoId, texto1, texto2, texto3, exito);
    }

    /// <summary>
    /// reciboId is an int while the other invoice ids here are longs. The nullable clienteId is
    /// passed through exactly as in FacturasPorFoliosAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> FacturasContraReciboAsync(
      System.Data.IDbConnection conexion,
      int reciboId,
      long? clienteId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCobranzaDatos.FacturasContraReciboAsync(conexion, reciboId, clienteId);
    }

    /// <summary>
    /// ids and clienteId pass straight through. An empty ids list is not shortcut here, and the int
    /// result is returned as is.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> AjenasAsync(
      System.Data.IDbConnection conexion,
      System.Collections.Generic.List<long> ids,
      long clienteId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCobranzaDatos.AjenasAsync(conexion, ids, clienteId);
    }

    /// <summary>
    /// Takes the same List&lt;long&gt; of ids as AjenasAsync, but without a client, and returns
    /// object rows.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> SaldosAsync(
      System.Data.IDbConnection conexion,
      System.Collections.Generic.List<long> ids,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCobranzaDatos.SaldosAsync(conexion, ids);
    }

    /// <summary>
    /// Uses the same FiltroFacturas as ContarFacturasAsync, so a page and its total can come from
    /// one filter. pagina and tamano reach ListarAsync unchecked, so zero or negative values are
    /// left to it.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> ListarFacturasAsync(
      System.Data.IDbConnection conexion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.FiltroFacturas filtro,
      bool opcion,
      int pagina,
      int tamano,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.ListarAsync(conexion, filtro, opcion, pagina, tamano);
    }

    /// <summary>
    /// Returns long, while ContarCobrosAsync returns int. Code that handles both counts must widen
    /// the cobros total.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> ContarFacturasAsync(
      System.Data.IDbConnection conexion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.FiltroFacturas filtro,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasConsultasDatos.ContarAsync(conexion, filtro);
    }

    /// <summary>
    /// selector 1 sends id and ruta to ChecadasDatos.PonerFotoAsync in the Asistencia module. Any
    /// other value goes to FacturasPdfDatos.AnotarRutaPdfSiVaciaAsync. The id therefore names an
    /// Asistencia record or an invoice depending on the selector.
    /// </summary>
    internal static System.Threading.Tasks.Task AnotarRutaAsync(
      System.Data.IDbConnection conexion,
      long id,
      string ruta,
      int selector)
    {
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Asistencia.Datos.ChecadasDatos.PonerFotoAsync(conexion, id, ruta);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPdfDatos.AnotarRutaPdfSiVaciaAsync(conexion, id, ruta);
      }
    }

    /// <summary>
    /// The tuple holds a nullable DateTime, a string and two nullable ints, in the callee's order.
    /// Its elements are unnamed, so callers read them as Item1 to Item4.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<System.DateTime?, string, int?, int?>> EstadoParaRelacionesAsync(
      System.Data.IDbConnection conexion,
      long documentoId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCatalogosDatos.EstadoParaRelacionesAsync(conexion, documentoId);
    }

    /// <summary>
    /// Uses long.Parse with the current culture and integer style. "42" and " -7 " parse, while
    /// "1,000" and "3.0" throw FormatException. null throws ArgumentNullException, and
    /// "9223372036854775808" throws OverflowException because it is one past long.MaxValue.
    /// </summary>
    internal static long ParseLong(
      string texto,
      int selector)
    {
      return long.Parse(texto);
    }

    /// <summary>
    /// Returns another unnamed tuple, Item1 an int? and Item2 and Item3 nullable DateTimes, exactly
    /// as the callee builds it.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<int?, System.DateTime?, System.DateTime?>> EstadoDocumentoAsync(
      System.Data.IDbConnection conexion,
      long documentoId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasTimbradoDatos.EstadoDocumentoAsync(conexion, documentoId);
    }

    /// <summary>
    /// The transaction comes third here, after cuenta, unlike the write helpers that take it
    /// second.
    /// </summary>
    internal static System.Threading.Tasks.Task<object> CuentaCatalogoAsync(
      System.Data.IDbConnection conexion,
      string cuenta,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.CuentaCatalogoAsync(conexion, cuenta, transaccion);
    }

    /// <summary>
    /// The CobroCancelarRow is returned without a null check. A cobroId with no match surfaces
    /// however PagosEdicionDatos reports it.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.CobroCancelarRow> CobroParaCancelarAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.CobroParaCancelarAsync(conexion, cobroId);
    }

    /// <summary>
    /// A null clienteId is passed on unchanged to PagosConsultasDatos.ClientesAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> ClientesCobrosAsync(
      System.Data.IDbConnection conexion,
      long? clienteId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.ClientesAsync(conexion, clienteId);
    }

    /// <summary>
    /// Reads by cobroId and definicionId with the transaction last. Its result type is shared with
    /// the invoice variant above.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasPolizaDatos.PolizaExistente> PolizaExistenteCobroAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      int definicionId,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.PolizaExistenteAsync(conexion, cobroId, definicionId, transaccion);
    }

    /// <summary>
    /// Reads within the caller's transaction, which is passed last, and returns the row as object.
    /// </summary>
    internal static System.Threading.Tasks.Task<object> CobroParaPolizaAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.CobroParaPolizaAsync(conexion, cobroId, transaccion);
    }

    /// <summary>
    /// Requires the SqlClient types. cobroId, definicionId, importe and texto are forwarded in this
    /// order to PolizaCobroDefinicion.ArmarAsync, whose Resultado is returned unchanged.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaCobroDefinicion.Resultado> ArmarPolizaCobroAsync(
      Microsoft.Data.SqlClient.SqlConnection conexion,
      Microsoft.Data.SqlClient.SqlTransaction transaccion,
      long cobroId,
      int definicionId,
      decimal importe,
      string texto,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaCobroDefinicion.ArmarAsync(conexion, transaccion, cobroId, definicionId, importe, texto);
    }

    /// <summary>
    /// id and texto go first, then the transaction. The account string is returned as is.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> CuentaClienteUsadaAsync(
      System.Data.IDbConnection conexion,
      long id,
      string texto,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.CuentaClienteUsadaAsync(conexion, id, texto, transaccion);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<string>> CuentasBancoAsync(
      System.Data.IDbConnection conexion,
      long id,
      string texto,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      // selector 1 looks up through CuentasBancoPorNombreAsync, and any other value through
      // CuentasBancoUsadasAsync. Both receive identical arguments and return a sequence of
      // strings.
      switch (selector)
      {
        case 1:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.CuentasBancoPorNombreAsync(conexion, id, texto, transaccion);
        default:
          return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.CuentasBancoUsadasAsync(conexion, id, texto, transaccion);
      }
    }

    /// <summary>
    /// Each element is an unnamed (double, decimal) pair, exactly as IvaPorTasaAsync builds it.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<(double, decimal)>> IvaPorTasaAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      System.Data.IDbTransaction transaccion,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosContabilidadDatos.IvaPorTasaAsync(conexion, cobroId, transaccion);
    }

    /// <summary>
    /// Counterpart of InsertarPolizaFacturaAsync for the PagosPolizaEscrituraDatos.PolizaNueva
    /// type. Only the argument type tells the two insert paths apart.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> InsertarPolizaCobroAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.PolizaNueva poliza,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.InsertarPolizaAsync(conexion, transaccion, poliza);
    }

    /// <summary>
    /// Same positional passing as the invoice movement insert, but with twelve values and none of
    /// the three doubles. The two signatures are not interchangeable, and adjacent strings or longs
    /// swapped here still compile.
    /// </summary>
    internal static System.Threading.Tasks.Task<long> InsertarMovimientoCobroAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long polizaId,
      string texto1,
      string texto2,
      string texto3,
      string texto4,
      decimal importe1,
      decimal importe2,
      long id1,
      long id2,
      string texto5,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.InsertarMovimientoAsync(conexion, transaccion, polizaId, texto1, texto2, texto3, texto4, importe1, importe2, id1, id2, texto5);
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.EstadoCobroFecha> EstadoParaFechaAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.EstadoParaFechaAsync(conexion, cobroId);
    }

    /// <summary>
    /// Returns an unnamed (string, int, DateTime?) tuple. Like CambiarFechaAsync, it takes the
    /// caller's transaction and cobroId, so both can run inside one transaction.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.ValueTuple<string, int, System.DateTime?>> RevisionFechaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long cobroId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.RevisionFechaAsync(conexion, transaccion, cobroId);
    }

    /// <summary>
    /// The new fecha is forwarded as a non-nullable DateTime. Nothing here compares it with the
    /// value RevisionFechaAsync reads.
    /// </summary>
    internal static System.Threading.Tasks.Task CambiarFechaAsync(
      System.Data.IDbConnection conexion,
      System.Data.IDbTransaction transaccion,
      long cobroId,
      System.DateTime fecha,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosEdicionDatos.CambiarFechaAsync(conexion, transaccion, cobroId, fecha);
    }

    /// <summary>
    /// Uses the same FiltroCobros as ContarCobrosAsync. pagina and tamano reach
    /// PagosConsultasDatos.ListarAsync without validation.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IEnumerable<object>> ListarCobrosAsync(
      System.Data.IDbConnection conexion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.FiltroCobros filtro,
      int pagina,
      int tamano,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.ListarAsync(conexion, filtro, pagina, tamano);
    }

    internal static System.Threading.Tasks.Task<int> ContarCobrosAsync(
      System.Data.IDbConnection conexion,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.FiltroCobros filtro,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosConsultasDatos.ContarAsync(conexion, filtro);
    }

    /// <summary>
    /// Returns a single ClonOrigenRow for the cobro, while ClonLigasAsync below returns the list of
    /// ClonLigaRow for the same cobroId.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Facturacion.Datos.PagosRepDatos.ClonOrigenRow> ClonOrigenAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosRepDatos.ClonOrigenAsync(conexion, cobroId);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Facturacion.Datos.PagosRepDatos.ClonLigaRow>> ClonLigasAsync(
      System.Data.IDbConnection conexion,
      long cobroId,
      int selector)
    {
      return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosRepDatos.ClonLigasAsync(conexion, cobroId);
    }

    internal static decimal ParseDecimal(
      string texto,
      System.IFormatProvider formato,
      int selector)
    {
      // Uses decimal.Parse with the given provider and number style. With the invariant culture
      // "1,234.50" yields 1234.50, and with a comma-decimal culture "1.234,50" yields the same
      // value. A null formato falls back to the current culture, a null texto throws
      // ArgumentNullException, and values beyond the decimal range throw OverflowException.
      return decimal.Parse(texto, formato);
    }
}
