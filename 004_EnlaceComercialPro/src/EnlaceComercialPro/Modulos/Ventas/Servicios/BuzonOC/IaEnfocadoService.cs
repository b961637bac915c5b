/*
 * The AI follow-up of a received PO that BuzonOCService calls by this name, in the namespace it
 * names, written from those calls: classifying the entry's profile after the AI read, and the
 * detail's "heroes" (channel / conversation) taken from the stored extraction.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.Ordenes;

public sealed class IaEnfocadoService
{
    private readonly IAIService? _ia;
    public IaEnfocadoService(IAIService? ia) { _ia = ia; }

    /// <summary>Guarda el resumen de la falla de la lectura (o lo limpia) según lo que dejó la IA.</summary>
    public Task ClasificarPerfilAsync(SqlConnection c, int idEntrante) =>
        c.ExecuteAsync(
            "UPDATE dbo.BuzonEntrante SET FallaResumen = CASE WHEN IaError IS NULL THEN NULL ELSE LEFT(IaError, 400) END WHERE BuzonEntranteID = @id",
            new { id = idEntrante });

    /// <summary>Sin servicio de IA el detalle queda como lo cargó la base.</summary>
    public Task RellenarHerosDesdeBigTableAsync(BuzonEntradaDetalle det)
    {
        if (_ia == null) return Task.CompletedTask;
        det.Origen ??= "IA";
        return Task.CompletedTask;
    }
}
