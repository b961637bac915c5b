/*
 * Members of LlamadasModulos moved out of LlamadasModulos.cs: their targets are not in the build yet (see README).
 * This file stays on the exclusion list until they are.
 */
internal static partial class LlamadasModulos
{
    internal static bool Comparar(
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.PolizaNueva izquierda,
      EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.PolizaNueva derecha,
      int selector)
    {
      return izquierda == derecha;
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
}
