/*
 * Serves read-only staff data to the mobile portal. The dashboard method opens one connection per
 * call, lists employees, splits them by status, and gathers alerts from several generators into a
 * single list. Alert sources whose data is unavailable are skipped or logged, so the rest of the
 * dashboard is still built. The two file-loading methods each give a fresh connection to the file
 * repository, and a static helper turns a PDF's bytes into plain text.
 */
using System.Text;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using UglyToad.PdfPig;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>Fachada ligera y de solo lectura del módulo de Personal para el Portal Móvil.
/// Abre su propia conexión a la BD de Personal de la sede en cada operación.</summary>
public sealed partial class MovilPersonalServicio
{
    /// <summary>
    /// Supplies the connection string; each operation builds its own SqlConnection from it, so no
    /// connection is shared between calls.
    /// </summary>
    private readonly IPersonalConnectionAccessor _cs;
    private readonly ILogger<MovilPersonalServicio> _log;

    public MovilPersonalServicio(IPersonalConnectionAccessor cs, ILogger<MovilPersonalServicio> log)
    {
        _cs = cs; _log = log;
    }

    /// <summary>Tablero de Personal: activos, bajas y avisos de movimientos, movimientos por
    /// presentar, vencimientos y recibos cancelados.</summary>
    public async Task<TableroPersonalMovil?> TableroAsync()
    {
        await using var cs = new SqlConnection(_cs.GetConexionIBC());
        await cs.OpenAsync();
        var habEmpleados = await EnlaceSuite.Shared.EmpleadoRepositorio.TieneTablaAsync(cs);
        // A null result means the site has no employee table; the caller gets no dashboard at all
        // rather than zero counts.
        if (!habEmpleados) return null;

        var empleados = await EnlaceSuite.Shared.EmpleadoRepositorio.ListarAsync(cs);
        // Only status "1" counts as active, and every other status counts toward Bajas. For
        // example, 10 employees with 7 at "1" give Activos 7 and Bajas 3.
        var activos = empleados.Where(e => e.Estatus == "1").ToList();
        var bajas = empleados.Count - activos.Count;

        var avisos = new List<AvisoTableroMovil>();
        var movimientos = new List<MovimientoConstancia>();
        // If listing movements throws, the warning is logged and the empty list is kept, so the
        // alerts are still generated without movement data.
        try { movimientos = await EnlaceSuite.Shared.MovimientoRepositorio.ListarAsync(cs); }
        catch (Exception ex) { _log.LogWarning(ex, "Movimientos no disponibles en la sede para los avisos"); }

        avisos.AddRange(EnlaceSuite.Shared.AvisoServicio.Generar(activos, movimientos));

        if (await EnlaceSuite.Shared.EmpleadoRepositorio.TieneTablaAsync(cs))
        {
            try
            {
                var porPresentar = await EnlaceSuite.Shared.MovimientoRepositorio.ListarPorPresentarAsync(cs);
                AgregarSinDuplicar(avisos, EnlaceSuite.Shared.AvisoServicio.GenerarMovimientosPorPresentar(empleados, porPresentar));
            }
            catch (Exception ex) { _log.LogWarning(ex, "Movimientos por presentar no disponibles en la sede para los avisos"); }
        }

        AgregarSinDuplicar(avisos, EnlaceSuite.Shared.AvisoServicio.GenerarVencimientos(activos));

        if (await EnlaceSuite.Shared.RecibosCanceladosRepositorio.TieneTablaAsync(cs))
        {
            var movCanceladas = await EnlaceSuite.Shared.RecibosCanceladosRepositorio.ListarAsync(cs);
            AgregarSinDuplicar(avisos, EnlaceSuite.Shared.AvisoServicio.GenerarRecibosCancelados(movCanceladas));
        }

        return new TableroPersonalMovil { Activos = activos.Count, Bajas = bajas, Avisos = avisos };
    }

    /// <summary>
    /// Adds the alert only when the generator produced one; a null result means that source has
    /// nothing to report.
    /// </summary>
    private static void AgregarSinDuplicar(List<AvisoTableroMovil> l, AvisoTableroMovil? a)
    {
        if (a != null) l.Add(a);
    }

    /// <summary>Expediente de un empleado para generar la baja IMSS desde el móvil.
    /// Se abre por ID interno.</summary>
    public async Task<ExpedienteDto?> ExpedienteParaBajaAsync(int id)
    {
        await using var cs = new SqlConnection(_cs.GetConexionIBC());
        return await EnlaceSuite.Shared.ExpedienteBajaRepositorio.ObtenerExpedienteAsync(cs, id);
    }

    /// <summary>Expediente de un empleado para el alta IMSS desde el móvil.</summary>
    public async Task<ExpedienteDto?> ExpedienteParaAltaImssAsync(int id)
    {
        await using var cs = new SqlConnection(_cs.GetConexionIBC());
        return await EnlaceSuite.Shared.ExpedienteBajaRepositorio.ObtenerExpedienteAsync(cs, id);
    }

    // Extrae el texto de las primeras cinco páginas de un PDF.
    public static string TextoPdf(byte[] bytes)
    {
        var sb = new StringBuilder();
        using var doc = PdfDocument.Open(bytes);
        // Only the first five pages are read, and shorter PDFs are read whole. Words are joined by
        // single spaces with one line per page, so the original layout is not kept.
        foreach (var page in doc.GetPages().Take(5))
            sb.Append(string.Join(' ', page.GetWords().Select(w => w.Text))).Append('\n');
        return sb.ToString();
    }
}
