/*
 * The SQL of Empresas360Service (hierarchy, team, timeline and extras of a CRM company), written from
 * its callers. The statements are those of the older EnlaceComercialPro.Services.Crm.Empresas360Service
 * over the same ECRMP_* tables; what the current service adds is new: the parent candidates limited to
 * the user's companies (fn_EmpresaBusquedaPermitida, as EmpresasRepository limits them), the member
 * look-ups, and a timeline that bridges by RFC only when the RFC is not the excluded one (@rfcOk = 0).
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

internal static class SqlCrm
{
    public const string EmpresasJerarquia_Todas = @"
                ;WITH Tree AS (
                    SELECT IdEmpresa, IdEmpresaPadre, RazonSocial, RFC, Sector, 0 AS Profundidad
                    FROM ECRMP_Empresas WHERE IdEmpresa = @id
                    UNION ALL
                    SELECT e.IdEmpresa, e.IdEmpresaPadre, e.RazonSocial, e.RFC, e.Sector, t.Profundidad + 1
                    FROM ECRMP_Empresas e
                    INNER JOIN Tree t ON e.IdEmpresaPadre = t.IdEmpresa
                    WHERE t.Profundidad < 10
                )
                SELECT * FROM Tree ORDER BY Profundidad, RazonSocial
                OPTION (MAXRECURSION 10)";

    public const string EmpresasJerarquia_Descendientes = @"
                ;WITH Descendientes AS (
                    SELECT IdEmpresa FROM ECRMP_Empresas WHERE IdEmpresa = @id
                    UNION ALL
                    SELECT e.IdEmpresa FROM ECRMP_Empresas e
                    INNER JOIN Descendientes d ON e.IdEmpresaPadre = d.IdEmpresa
                )
                SELECT IdEmpresa FROM Descendientes
                OPTION (MAXRECURSION 10)";

    public const string Empresas_DisponiblesParaPadre = @"
                SELECT IdEmpresa, NombreComercial, RazonSocial, RFC, Sector, Estatus
                FROM ECRMP_Empresas WHERE Estatus = 'ACTIVA'
                  AND (@soloDe IS NULL OR dbo.fn_EmpresaBusquedaPermitida(BusinessEntityID, @soloDe) = 1)
                ORDER BY RazonSocial";

    /// <summary>
    /// Yields a count of matching rows, which is zero when no company has that id.
    /// </summary>
    public const string Empresa_ExistsById = "SELECT COUNT(1) FROM ECRMP_Empresas WHERE IdEmpresa = @id";

    /// <summary>
    /// Changes only this company's row, so its descendants keep their own parent links and move
    /// along with it.
    /// </summary>
    public const string Empresa_CambiarPadre = "UPDATE ECRMP_Empresas SET IdEmpresaPadre = @padre WHERE IdEmpresa = @id";

    /// <summary>
    /// Sorting by EsPrincipal DESC puts principal members first, then orders the rest by role and
    /// user.
    /// </summary>
    public const string Empresa_Team = @"
                SELECT IdMiembro, IdEmpresa, Usuario, RolEnEquipo, EsPrincipal, FechaAlta, Notas
                FROM ECRMP_EmpresasTeam
                WHERE IdEmpresa = @id
                ORDER BY EsPrincipal DESC, RolEnEquipo, Usuario";

    /// <summary>
    /// Returns no row when the user is not on that company's team.
    /// </summary>
    public const string EmpresaMiembro_ExistePorUsuario = "SELECT TOP 1 IdMiembro FROM ECRMP_EmpresasTeam WHERE IdEmpresa = @id AND Usuario = @u";

    /// <summary>
    /// Resets the flag on every member of the company, not on a single member.
    /// </summary>
    public const string EmpresaMiembro_LimpiarPrincipal = "UPDATE ECRMP_EmpresasTeam SET EsPrincipal = 0 WHERE IdEmpresa = @id";

    /// <summary>
    /// OUTPUT INSERTED.IdMiembro returns the new member's generated id as the statement's result.
    /// </summary>
    public const string EmpresaMiembro_Insert = @"
                INSERT INTO ECRMP_EmpresasTeam (IdEmpresa, Usuario, RolEnEquipo, EsPrincipal, Notas)
                OUTPUT INSERTED.IdMiembro
                VALUES (@IdEmpresa, @Usuario, @RolEnEquipo, @EsPrincipal, @Notas)";

    public const string EmpresaMiembro_Delete = "DELETE FROM ECRMP_EmpresasTeam WHERE IdMiembro = @id";

    /// <summary>
    /// Yields the company a member belongs to, since the delete statement takes only the member id.
    /// </summary>
    public const string EmpresaMiembro_EmpresaDe = "SELECT IdEmpresa FROM ECRMP_EmpresasTeam WHERE IdMiembro = @id";

    public const string Empresa_Get = "SELECT IdEmpresa, RFC, BusinessEntityID FROM ECRMP_Empresas WHERE IdEmpresa = @id";

    public const string Timeline_Unificado = @"
                ;WITH Eventos AS (
                    -- Eventos explícitos del timeline
                    SELECT Tipo, Subtipo, Titulo, Cuerpo, IdEntidadOrigen, Usuario, Fecha
                    FROM ECRMP_ActivityTimeline
                    WHERE IdEmpresa = @idEmpresa

                    UNION ALL

                    -- Tickets del HelpDesk
                    SELECT 'TICKET' AS Tipo,
                           t.Estado AS Subtipo,
                           CONCAT('Ticket #', t.IdTicket, ': ', t.Titulo) AS Titulo,
                           t.Descripcion AS Cuerpo,
                           t.IdTicket AS IdEntidadOrigen,
                           t.CreadoPor AS Usuario,
                           t.FechaCreacion AS Fecha
                    FROM ECRMP_HelpDesk_Tickets t
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                    WHERE (@rfcOk = 0 AND p.RFC = @rfc)

                    UNION ALL

                    -- Cotizaciones
                    SELECT 'QUOTE' AS Tipo,
                           c.Estatus AS Subtipo,
                           CONCAT('Cotización ', ISNULL(c.FolioWeb, CAST(c.IdCotizacion AS NVARCHAR))) AS Titulo,
                           c.NotasAdicionales AS Cuerpo,
                           c.IdCotizacion AS IdEntidadOrigen,
                           c.CreadoPor AS Usuario,
                           c.FechaCreacion AS Fecha
                    FROM ECRMP_Cotizaciones c
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                    WHERE (@rfcOk = 0 AND p.RFC = @rfc)

                    UNION ALL

                    -- Actividades CRM
                    SELECT 'TASK' AS Tipo,
                           a.Tipo AS Subtipo,
                           ISNULL(a.Asunto, 'Actividad') AS Titulo,
                           a.Notas AS Cuerpo,
                           a.IdActividad AS IdEntidadOrigen,
                           a.CreadoPor AS Usuario,
                           a.FechaProgramada AS Fecha
                    FROM ECRMP_Actividades a
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = a.IdProspecto
                    WHERE (@rfcOk = 0 AND p.RFC = @rfc)

                    UNION ALL

                    -- Notas en prospectos
                    SELECT 'NOTE' AS Tipo,
                           NULL AS Subtipo,
                           CONCAT('Nota — ', LEFT(n.Nota, 80)) AS Titulo,
                           n.Nota AS Cuerpo,
                           n.IdNota AS IdEntidadOrigen,
                           n.CreadoPor AS Usuario,
                           n.FechaCreacion AS Fecha
                    FROM ECRMP_Notas n
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = n.IdProspecto
                    WHERE (@rfcOk = 0 AND p.RFC = @rfc)
                )
                SELECT TOP (@limite) *
                FROM Eventos
                ORDER BY Fecha DESC";

    public const string Empresa_Extras_Get = @"
                SELECT HealthScore, AccountPlan, UltimaActividadFecha, IndustriaSegmento
                FROM ECRMP_Empresas WHERE IdEmpresa = @id";

    /// <summary>
    /// UltimaActividadFecha is read by the select above but is not in this SET list, so this update
    /// leaves it unchanged.
    /// </summary>
    public const string Empresa_Extras_Update = @"
                UPDATE ECRMP_Empresas
                   SET HealthScore = @HealthScore,
                       AccountPlan = @AccountPlan,
                       IndustriaSegmento = @IndustriaSegmento
                 WHERE IdEmpresa = @IdEmpresa";
}
