/*
 * Reads and writes CRM activity rows with Dapper, opening a fresh connection from the injected
 * context in each public method. Listing and single reads join the activity to its prospect,
 * opportunity, creator user and call record. Completing, rescheduling, templating and access
 * checks are single statements, except CompletarAsync, which wraps the completion and an optional
 * follow-up insert in one transaction. When a scoring service was supplied, completing an activity
 * through GuardarAsync or CompletarAsync then recomputes the linked prospect's score through
 * RecalcularScoreAsync.
 */
using EnlaceComercialPro.Services.Crm;
using System.Data;
using Dapper;
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Actividades;
public class ActividadesService:IActividadesService
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Optional collaborator; when null, every score recalculation is skipped.
    /// </summary>
    private readonly EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline.ILeadScoringService _scoring;
    public ActividadesService(ICrmDbContext db,EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline.ILeadScoringService scoring=null)
    {
        _db=db;_scoring=scoring;
    }

    /// <summary>
    /// Resolves the prospect from the activity's own Id_Prospecto, or else from its opportunity's
    /// prospect, and asks the scoring service to recompute it. Any exception from the lookup or the
    /// scoring call is caught and discarded, so the caller's write still counts as done.
    /// </summary>
    private async System.Threading.Tasks.Task RecalcularScoreAsync(System.Data.IDbConnection c,int idActividad)
    {
        if(_scoring==null)return;
        try
        {
            var idProspecto=await c.ExecuteScalarAsync<int?>(
                "SELECT COALESCE(a.Id_Prospecto,(SELECT TOP 1 o.Id_Prospecto FROM dbo.CRM_Oportunidad o WHERE o.Id_Oportunidad=a.Id_Oportunidad)) FROM dbo.CRM_Actividad a WHERE a.Id_Actividad=@id;",
                new{id=idActividad});
            // A null or non-positive id means the activity has no prospect by either route, so
            // nothing is scored.
            if(idProspecto.HasValue&&idProspecto.Value>0)
                await _scoring.CalcularYGuardarAsync(idProspecto.Value);
        }
        catch{}
    }
    /// <summary>Lista actividades (todas las del equipo) con propietario y, si es llamada, datos del canal.</summary>
    public async System.Threading.Tasks.Task<IEnumerable<EnlaceComercialPro.Modulos.Crm.Modelos.ActividadFull>> ListarAsync(string estado,string tipo,int? idProspecto,DateTime? desde,DateTime? hasta,string soloDe=null)
    {
        using var c=_db.OpenConnection();
        // Null becomes an empty string and case is ignored, so "hoy" and "HOY" both select today's
        // filter.
        var f=(estado??"").ToUpper();
        // HOY spans today from midnight to 23:59:59.997 whatever the completion state; ATRASADAS
        // is incomplete and scheduled before now; FUTURAS is incomplete and scheduled now or
        // later; any other value adds no condition. Only these fixed fragments are spliced into
        // the SQL text; every user value goes through parameters.
        string cond=f=="HOY"?"AND (a.Fecha_Programada BETWEEN DATEADD(DAY,DATEDIFF(DAY,0,GETDATE()),0) AND DATEADD(DAY,DATEDIFF(DAY,0,GETDATE()),0)+'23:59:59.997')":(f=="ATRASADAS"?"AND a.Completado=0 AND a.Fecha_Programada<GETDATE()":(f=="FUTURAS"?"AND a.Completado=0 AND a.Fecha_Programada>=GETDATE()":""));
        // Results are capped at 500 rows, pending ones first, then by scheduled date. A blank tipo
        // is sent as NULL so its filter drops out, just like a null prospect, date or creator.
        return await c.QueryAsync<EnlaceComercialPro.Modulos.Crm.Modelos.ActividadFull>($@"
SELECT TOP 500 a.Id_Actividad IdActividad,a.Id_Prospecto IdProspecto,ISNULL(pr.RazonSocial,'') Prospecto,
 a.Id_Oportunidad IdOportunidad,ISNULL(op.Nombre_Oportunidad,'') Oportunidad,a.Tipo,a.Asunto,a.Notas,a.Fecha_Programada FechaProgramada,a.Completado,
 a.Duracion_Minutos DuracionMinutos,a.Fecha_Creacion FechaCreacion,a.Creado_Por CreadoPor,
 COALESCE(uo.Nombre_Completo,uo.Usuario,a.Creado_Por) Responsable,c.Canal CanalLlamada,c.Duracion_Segundos DuracionLlamada
FROM dbo.CRM_Actividad a
LEFT JOIN dbo.CRM_Prospecto pr ON pr.Id_Prospecto=a.Id_Prospecto
LEFT JOIN dbo.CRM_Oportunidad op ON op.Id_Oportunidad=a.Id_Oportunidad
LEFT JOIN dbo.Usuario uo ON uo.Usuario=a.Creado_Por
LEFT JOIN dbo.CRM_Llamada c ON c.Id_Actividad=a.Id_Actividad
WHERE 1=1 {cond}
 AND (@tipo IS NULL OR a.Tipo=@tipo)
 AND (@idProspecto IS NULL OR a.Id_Prospecto=@idProspecto)
 AND (@desde IS NULL OR a.Fecha_Programada>=@desde) AND (@hasta IS NULL OR a.Fecha_Programada<=@hasta)
 AND (@soloDe IS NULL OR a.Creado_Por=@soloDe)
ORDER BY a.Completado ASC,a.Fecha_Programada ASC,a.Fecha_Creacion DESC;",
            new{tipo=string.IsNullOrWhiteSpace(tipo)?null:tipo,idProspecto,desde,hasta,soloDe});
    }

    public async System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Crm.Modelos.ActividadFull> GetAsync(int id)
    {
        using var c=_db.OpenConnection();
        // Returns null when the id does not exist. Call channel and duration are null for
        // activities without a call row.
        return await c.QueryFirstOrDefaultAsync<EnlaceComercialPro.Modulos.Crm.Modelos.ActividadFull>(
            @"SELECT a.Id_Actividad IdActividad,a.Id_Prospecto IdProspecto,ISNULL(pr.RazonSocial,'') Prospecto,
 a.Id_Oportunidad IdOportunidad,ISNULL(op.Nombre_Oportunidad,'') Oportunidad,a.Tipo,a.Asunto,a.Notas,a.Fecha_Programada FechaProgramada,a.Completado,
 a.Duracion_Minutos DuracionMinutos,a.Fecha_Creacion FechaCreacion,a.Creado_Por CreadoPor,
 COALESCE(uo.Nombre_Completo,uo.Usuario,a.Creado_Por) Responsable,c.Canal CanalLlamada,c.Duracion_Segundos DuracionLlamada
FROM dbo.CRM_Actividad a
LEFT JOIN dbo.CRM_Prospecto pr ON pr.Id_Prospecto=a.Id_Prospecto
LEFT JOIN dbo.CRM_Oportunidad op ON op.Id_Oportunidad=a.Id_Oportunidad
LEFT JOIN dbo.Usuario uo ON uo.Usuario=a.Creado_Por
LEFT JOIN dbo.CRM_Llamada c ON c.Id_Actividad=a.Id_Actividad
WHERE a.Id_Actividad=@id;",new{id});
    }

    /// <summary>Sólo el creador (o un admin) puede completar/posponer/eliminar una actividad.</summary>
    public async System.Threading.Tasks.Task<bool> TieneAccesoAsync(int idActividad,string usuario)
    {
        using var c=_db.OpenConnection();
        // The count is 1 when the activity exists and the user either created it or has the
        // Administrador role; it is 0 for an unknown id.
        var n=await c.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.CRM_Actividad a WHERE a.Id_Actividad=@id AND (a.Creado_Por=@u OR EXISTS(SELECT 1 FROM dbo.Usuario WHERE Usuario.Usuario=@u AND Usuario.Rol='Administrador'));",new{id=idActividad,u=usuario});
        return n==1;
    }

    /// <summary>Cualquier usuario puede programar una actividad; debe apuntar a un prospecto del equipo.</summary>
    public async System.Threading.Tasks.Task<bool> PuedeSobreProspectoAsync(int idProspecto,string usuario)
    {
        using var c=_db.OpenConnection();
        // Only checks that the prospect exists; the result does not depend on the user.
        var n=await c.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM dbo.CRM_Prospecto WHERE Id_Prospecto=@id;",new{id=idProspecto,u=usuario});
        return n==1;
    }

    /// <summary>Crea o actualiza una actividad (si viene IdActividad). Al actualizarla marcada como completada
    /// recalcula el puntaje del prospecto.</summary>
    public async System.Threading.Tasks.Task<int> GuardarAsync(EnlaceComercialPro.Modulos.Crm.Modelos.ActividadReq req,string usuario)
    {
        using var c=_db.OpenConnection();
        // A positive IdActividad updates that row; a missing, zero or negative one inserts a new
        // row.
        if(req.IdActividad.HasValue&&req.IdActividad.Value>0)
        {
            // The update leaves Creado_Por and Fecha_Creacion untouched, so ownership checked by
            // TieneAccesoAsync stays with the original creator.
            await c.ExecuteAsync(
                @"UPDATE dbo.CRM_Actividad SET Id_Prospecto=@IdProspecto,Id_Oportunidad=@IdOportunidad,Tipo=@Tipo,Fecha_Programada=@FechaProgramada,Asunto=@Asunto,Notas=@Notas,Completado=@Completado,Duracion_Minutos=@DuracionMinutos
                  WHERE Id_Actividad=@IdActividad;",req);
            // The score is recomputed whenever the saved state is completed, even if the row was
            // already completed before.
            if(req.Completado)await RecalcularScoreAsync(c,req.IdActividad.Value);
            return req.IdActividad.Value;
        }
        // SCOPE_IDENTITY in the same batch returns the new row's id; a newly inserted activity
        // does not trigger rescoring, even when inserted as completed.
        return await c.ExecuteScalarAsync<int>(
            @"INSERT INTO dbo.CRM_Actividad (Id_Prospecto,Id_Oportunidad,Tipo,Fecha_Programada,Asunto,Notas,Completado,Duracion_Minutos,Creado_Por)
VALUES (@IdProspecto,@IdOportunidad,@Tipo,@FechaProgramada,@Asunto,@Notas,@Completado,@DuracionMinutos,@CreadoPor);
SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new{req.IdProspecto,req.IdOportunidad,req.Tipo,req.FechaProgramada,req.Asunto,req.Notas,req.Completado,req.DuracionMinutos,CreadoPor=usuario});
    }

    public async System.Threading.Tasks.Task EliminarAsync(int id)
    {
        using var c=_db.OpenConnection();
        await c.ExecuteAsync("DELETE FROM dbo.CRM_Actividad WHERE Id_Actividad=@id;",new{id});
    }

    /// <summary>Completa una actividad, registra opcionalmente el resultado y, si se pide, crea la siguiente
    /// — todo en una transacción. Devuelve el Id_Actividad de la siguiente creada, si la hubo.</summary>
    public async System.Threading.Tasks.Task<int?> CompletarAsync(int id,EnlaceComercialPro.Modulos.Crm.Modelos.CompletarActividadReq req,string usuario)
    {
        // A blank result becomes null, which the update's ISNULL treats as keep the stored value.
        string rc=string.IsNullOrWhiteSpace(req?.Resultado)?null:req.Resultado.Trim();int? agendada=null;
        bool seCompletoAhora;
        using(var c=_db.OpenConnection())
        using(var t=c.BeginTransaction())
        {
            // The Completado=0 guard makes this idempotent: a second call matches no row, so no
            // follow-up is scheduled and no rescoring happens. Extra notes are appended after a
            // line feed; empty or null notes leave Notas as is.
            seCompletoAhora=await c.ExecuteAsync("UPDATE dbo.CRM_Actividad SET Completado=1,Resultado=ISNULL(@Resultado,Resultado),Notas=CASE WHEN ISNULL(@NotasExtra,N'')=N'' THEN Notas ELSE CONCAT(Notas,CHAR(10),@NotasExtra) END WHERE Id_Actividad=@id AND Completado=0;",new{id,Resultado=rc,NotasExtra=req?.Notas},t)==1;
            if(seCompletoAhora&&req!=null&&req.AgendarSiguiente)
            {
                // ISNULL maps a missing prospect to 0, so activities tied only to an opportunity
                // get no follow-up.
                var ag=await c.QueryFirstOrDefaultAsync<(int Id,int? Oport)>("SELECT ISNULL(Id_Prospecto,0) Id,Id_Oportunidad Oport FROM dbo.CRM_Actividad WHERE Id_Actividad=@id;",new{id},t);
                if(ag.Id>0)
                {
                    // Zero or negative days fall back to 3, e.g. DiasSiguiente=-2 schedules three
                    // days from the server's current time.
                    int dias=req.DiasSiguiente>0?req.DiasSiguiente:3;
                    var tipoSig=string.IsNullOrWhiteSpace(req.TipoSiguiente)?AgendarSiguienteService.TipoSiguienteDefecto:req.TipoSiguiente.Trim();
                    agendada=await c.ExecuteScalarAsync<int>(
                        "INSERT INTO dbo.CRM_Actividad (Id_Prospecto,Id_Oportunidad,Tipo,Fecha_Programada,Asunto,Notas,Completado,Creado_Por) VALUES (@IdProspecto,@IdOportunidad,@Tipo,DATEADD(DAY,@dias,GETDATE()),@Asunto,N'',0,@Usuario); SELECT CAST(SCOPE_IDENTITY() AS INT);",
                        new{IdProspecto=ag.Id,IdOportunidad=ag.Oport,Tipo=tipoSig,dias,Asunto=string.IsNullOrWhiteSpace(req.AsuntoSiguiente)?null:req.AsuntoSiguiente.Trim(),Usuario=usuario},t);
                }
            }
            // Committed even when nothing was updated; in that case the transaction holds no
            // changes.
            t.Commit();
        }
        if(seCompletoAhora)
        {
            // Rescoring runs after the commit on a separate connection, outside the transaction.
            using var c=_db.OpenConnection();
            await RecalcularScoreAsync(c,id);
        }
        return agendada;
    }

    public async System.Threading.Tasks.Task ReabrirAsync(int id)
    {
        using var c=_db.OpenConnection();
        // Clears the flag without touching Resultado or the notes appended on completion.
        await c.ExecuteAsync("UPDATE dbo.CRM_Actividad SET Completado=0 WHERE Id_Actividad=@id;",new{id});
    }

    /// <summary>Pospone una actividad (días desde hoy; si no viene, 1 día).</summary>
    public async System.Threading.Tasks.Task PosponerAsync(int id,int dias)
    {
        // Only zero is replaced; a negative value moves the date backwards, e.g. -2 sets it two
        // days before now.
        if(dias==0)dias=1;
        using var c=_db.OpenConnection();
        await c.ExecuteAsync("UPDATE dbo.CRM_Actividad SET Fecha_Programada=DATEADD(DAY,@dias,GETDATE()) WHERE Id_Actividad=@id;",new{id,dias});
    }

    /// <summary>Crea una actividad porpuesta desde una plantilla (días desde hoy), aplicada a un prospecto. Devuelve el Id_Actividad creado.</summary>
    public async System.Threading.Tasks.Task<int> AplicarPlantillaAsync(int idProspecto,int idPlantilla,string usuario)
    {
        using var c=_db.OpenConnection();
        var pl=await c.QueryFirstOrDefaultAsync<dynamic>("SELECT Nombre,Asunto,Notas,Dias,Tipo,Duracion_Minutos Duracion FROM dbo.CRM_PlantillaActividad WHERE Id_PlantillaActividad=@id;",new{id=idPlantilla});
        if(pl==null)throw new System.ArgumentException("Plantilla no encontrada");
        // The date comes from local midnight plus the template's days, unlike the server-time
        // GETDATE used by the postpone and follow-up paths. A template with Dias=2 gives midnight
        // two days from today.
        DateTime fecha=DateTime.Today.AddDays((int)pl.Dias);
        // The inserted row has no opportunity and is created as not completed.
        return await c.ExecuteScalarAsync<int>(
            "INSERT INTO dbo.CRM_Actividad (Id_Prospecto,Tipo,Fecha_Programada,Asunto,Notas,Completado,Duracion_Minutos,Creado_Por) VALUES (@IdProspecto,@Tipo,@FechaProgramada,@Asunto,@Notas,0,@Duracion,@Usuario); SELECT CAST(SCOPE_IDENTITY() AS INT);",
            new{IdProspecto=idProspecto,Tipo=(string)pl.Tipo,FechaProgramada=fecha,Asunto=(string)pl.Asunto,Notas=(string)pl.Notas,Usuario=usuario,Duracion=(int?)pl.Duracion});
    }

    /// <summary>
    /// Returns null for null or whitespace, otherwise the trimmed text cut to max characters, e.g.
    /// "  abcdef " with max 3 gives "abc".
    /// </summary>
    internal static string Recortar(string v,int max){return string.IsNullOrWhiteSpace(v)?null:(v.Trim().Length>max?v.Trim().Substring(0,max):v.Trim());}
}
