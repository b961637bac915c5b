using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Helper compartido por Pipeline Avanzado, Forecast, Cotizador, Reportes, Dashboard y Radar.
/// FUENTE ÚNICA del JOIN al catálogo de etapas (`ECRMP_Prospectos.Estatus` → `ECRMP_Etapas.Estatus`)
/// y de las expresiones de estado del prospecto.
///
/// Los filtros propios de cada consulta (NOLOCK, aislamiento por empresa, etc.) los aplican LOS
/// CONSUMIDORES: este helper SOLO entrega expresiones SQL atómicas.
/// </summary>
public static class ForecastSql
{
    // ---------------- Fragmentos ESTÁTICOS (sin variación por llamador) ----------------

    /// <summary>Expresión del código de etapa EN VIVO del prospecto (coalesce del set vacío).</summary>
    public const string Codigo = "ISNULL(NULLIF(p.Estatus,''),'NUEVO')";

    /// <summary>
    /// JOIN al catálogo de etapas. Desempate determinista por <c>Activo</c> DESC, luego
    /// <c>Orden</c>: un catálogo con 2 filas del mismo <c>Estatus</c> es posible (no hay UQ)
    /// y TOP 1 sin ORDER BY tomaría cualquiera EN SILENCIO. Una fila activa SIEMPRE gana si
    /// existe una. Requiere `FROM ECRMP_Prospectos p`.
    /// </summary>
    public const string ApplyEtapa =
        @"
                OUTER APPLY (SELECT TOP 1 e.EsGanada, e.EsPerdida, e.Probabilidad, e.Nombre, e.Orden,
                                    CAST(ISNULL(e.Activo,1) AS INT) AS Activo
                             FROM ECRMP_Etapas e
                             WHERE e.Estatus = ISNULL(NULLIF(p.Estatus,''),'NUEVO')
                             ORDER BY ISNULL(e.Activo,1) DESC, e.Orden) et";

    /// <summary>Excluye los prospectos FUSIONADO (absorbidos en otro prospecto).</summary>
    public const string NoFusionado = "(ISNULL(p.Estatus,'') <> 'FUSIONADO')";

    /// <summary>Negocio ganado: flag de etapa con coalesce al código en vivo.</summary>
    public const string EsGanado =
        "(ISNULL(CAST(et.EsGanada AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'GANADO' THEN 1 ELSE 0 END) = 1)";

    /// <summary>Negocio perdido: flag de etapa con coalesce al código en vivo.</summary>
    public const string EsPerdido =
        "(ISNULL(CAST(et.EsPerdida AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'PERDIDO' THEN 1 ELSE 0 END) = 1)";

    /// <summary>
    /// Abierto: NO está FUSIONADO, NO es ganado y NO es perdido. Es la CONJUNCIÓN de
    /// <see cref="NoFusionado"/>, NOT <see cref="EsGanado"/> y NOT <see cref="EsPerdido"/>.
    /// Requiere ApplyEtapa.
    /// </summary>
    public const string EsAbierto =
        "((ISNULL(p.Estatus,'') <> 'FUSIONADO') AND NOT (ISNULL(CAST(et.EsGanada AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'GANADO' THEN 1 ELSE 0 END) = 1) AND NOT (ISNULL(CAST(et.EsPerdida AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'PERDIDO' THEN 1 ELSE 0 END) = 1))";

    /// <summary>Ganado REAL: fila terminal ganada Y NO FUSIONADO — el estatus "FUSIONADO"
    /// significa "absorbido en otro", NUNCA "vendido".</summary>
    public const string EsGanadoReal =
        "((ISNULL(p.Estatus,'') <> 'FUSIONADO') AND (ISNULL(CAST(et.EsGanada AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'GANADO' THEN 1 ELSE 0 END) = 1))";

    /// <summary>Perdido REAL: fila terminal perdida Y NO FUSIONADO (misma razón que
    /// <see cref="EsGanadoReal"/>: FUSIONADO no es perdida comercial).</summary>
    public const string EsPerdidoReal =
        "((ISNULL(p.Estatus,'') <> 'FUSIONADO') AND (ISNULL(CAST(et.EsPerdida AS INT), CASE WHEN ISNULL(NULLIF(p.Estatus,''),'NUEVO') = 'PERDIDO' THEN 1 ELSE 0 END) = 1))";

    /// <summary>
    /// Probabilidad EFECTIVA de la etapa ACTUAL del prospecto: una etapa INACTIVA se trata
    /// como probabilidad 10%, y una etapa activa sin probabilidad también cae a 10%.
    /// Requiere ApplyEtapa.
    /// </summary>
    public const string Probabilidad =
        "(CASE WHEN et.Activo = 1 THEN ISNULL(et.Probabilidad,10) ELSE 10 END)";

    /// <summary>
    /// Fecha en que el lead ENTRÓ a su etapa ACTUAL = MAX(fecha) del historial con
    /// EtapaNueva igual a la etapa vigente (una cuenta que va y regresa a una etapa queda
    /// desde su entrada más reciente); coalesce a FechaEtapa y luego FechaRegistro para
    /// leads anteriores al historial.
    /// </summary>
    public const string FechaCierre = @"COALESCE(
                    (SELECT MAX(h.Fecha) FROM ECRMP_EtapaHistorial h
                      WHERE h.IdProspecto = p.IdProspecto AND h.EtapaNueva = ISNULL(NULLIF(p.Estatus,''),'NUEVO')),
                    p.FechaEtapa, p.FechaRegistro)";

    /// <summary>
    /// Sincronización del valor estimado del lead con el Subtotal (sin IVA) de su cotización
    /// de referencia: una ACEPTADA tiene prioridad; si no, la VIGENTE/PENDIENTE_APROBACION no
    /// vencida más reciente. Se ignoran las cotizaciones de origen TICKET y las que no tienen
    /// Subtotal. Un lead FUSIONADO no se toca; un lead GANADO/PERDIDO sólo se actualiza desde
    /// una cotización ACEPTADA. Parámetro: @idProsp.
    /// </summary>
    public const string SincronizarValorEstimado = @"
                UPDATE p SET ValorEstimado = ref.Subtotal
                FROM ECRMP_Prospectos p
                CROSS APPLY (SELECT TOP 1 cz.Subtotal, cz.Estatus
                             FROM ECRMP_Cotizaciones cz
                             WHERE cz.IdProspecto = p.IdProspecto
                               AND ISNULL(cz.Origen,'') <> 'TICKET'
                               AND cz.Subtotal IS NOT NULL
                               AND (cz.Estatus = 'ACEPTADA'
                                    OR (cz.Estatus IN ('VIGENTE','PENDIENTE_APROBACION')
                                        AND NOT (ISNULL(cz.VigenciaDias, 0) > 0
                                                 AND DATEADD(DAY, cz.VigenciaDias, CAST(cz.FechaCreacion AS DATE)) < CAST(GETDATE() AS DATE))))
                             ORDER BY CASE WHEN cz.Estatus = 'ACEPTADA' THEN 0 ELSE 1 END, cz.FechaCreacion DESC, cz.IdCotizacion DESC) ref
                WHERE p.IdProspecto = @idProsp
                  AND ISNULL(p.Estatus,'') <> 'FUSIONADO'
                  AND (ref.Estatus = 'ACEPTADA' OR ISNULL(p.Estatus,'') NOT IN ('GANADO','PERDIDO'))";
}
