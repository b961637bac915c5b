/*
 * Reads and writes the mailbox settings and the reception log for e-mailed purchase orders.
 * Settings are a single config row joined to runtime row Id 1. The stored password comes back
 * separately, while the config object only flags whether one exists. Each mailbox check, processed
 * message and failure adds a row to the reception table with channel 'Correo'. Those rows feed the
 * recent-messages list and the already-processed check.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class BuzonOCCorreoDatos
{
    /// <summary>
    /// Returns true only when a config row exists and at least one client alias has origin
    /// 'Correo'. If either is missing, the query yields 0.
    /// </summary>
    public static async Task<bool> ListoAsync(IDbConnection c)
        => (await c.ExecuteScalarAsync<int>("select case when exists (select 1 from ERPEnlace_OC_Buzon_Config) and exists (select 1 from ERPEnlace_OC_ClienteAlias (nolock) where Origen='Correo') then 1 else 0 end")) == 1;

    public static async Task<(BuzonCorreoConfig Config, string? Password)> LeerAsync(IDbConnection c)
    {
        // Because of the cross join with runtime row Id 1, no row is returned unless that runtime
        // row exists, even when a config row does.
        const string SQL = """
select top 1 c.Activo, c.Host, c.Puerto, c.Ssl, c.Usuario, c.Password as PwdEnc, c.Carpeta,
c.SoloClientesConocidos, c.EnviarAcuse, r.UltimaRevision, r.UltimoError
from ERPEnlace_OC_Buzon_Config c cross join ERPEnlace_OC_Buzon_Runtime r with (rowlock)
where r.Id=1
""";
        var r = await c.QueryFirstOrDefaultAsync<(bool Activo, string Host, int Puerto, bool Ssl, string Usuario, string? PwdEnc, string Carpeta, bool SoloClientesConocidos, bool EnviarAcuse, DateTime? UltimaRevision, string? UltimoError)>(SQL);
        // With no row, the default tuple has a null Carpeta, which serves as the not-found signal.
        // A row whose Carpeta is null is handled the same way, returning an empty config and no
        // password.
        if (r.Carpeta is null) return (new BuzonCorreoConfig(), null);
        return (new BuzonCorreoConfig
        {
            Activo = r.Activo,
            Host = r.Host,
            Puerto = r.Puerto,
            Ssl = r.Ssl,
            Usuario = r.Usuario,
            TienePassword = !string.IsNullOrEmpty(r.PwdEnc),
            Carpeta = r.Carpeta,
            SoloClientesConocidos = r.SoloClientesConocidos,
            EnviarAcuse = r.EnviarAcuse,
            UltimaRevision = r.UltimaRevision,
            UltimoError = r.UltimoError
        }, r.PwdEnc);
    }

    public static async Task GuardarAsync(IDbConnection c, BuzonCorreoGuardarReq q, string usuario)
    {
        // Merging on Id 1 keeps the config to one row: it updates that row if present, otherwise
        // inserts it with Id 1.
        const string SQL = """
merge ERPEnlace_OC_Buzon_Config as t
using (select @Activo Activo, @Host Host, @Puerto Puerto, @Ssl Ssl, @Usuario Usuario, @pwd Pwd, @Carpeta Carpeta, @SoloClientesConocidos Solo, @EnviarAcuse Acuse, @u UsuarioMod) as s
on t.Id=1
when matched then update set Activo=s.Activo, Host=s.Host, Puerto=s.Puerto, Ssl=s.Ssl, Usuario=s.Usuario,
 Password=coalesce(s.Pwd, t.Password), Carpeta=s.Carpeta, SoloClientesConocidos=s.Solo, EnviarAcuse=s.Acuse,
 FechaModificacion=getdate(), UsuarioModificacion=s.UsuarioMod
when not matched then insert (Id, Activo, Host, Puerto, Ssl, Usuario, Password, Carpeta, SoloClientesConocidos, EnviarAcuse, UsuarioModificacion, FechaModificacion)
 values (1, s.Activo, s.Host, s.Puerto, s.Ssl, s.Usuario, s.Pwd, s.Carpeta, s.Solo, s.Acuse, s.UsuarioMod, getdate());
""";
        // A null or empty password becomes null, and the update then keeps whatever Password was
        // stored.
        string? pwd = string.IsNullOrEmpty(q.Password) ? null : clave_sql.AplicarALN(q.Password, clave_sql.Llave);
        await c.ExecuteAsync(SQL, new
        {
            q.Activo,
            q.Host,
            q.Puerto,
            q.Ssl,
            q.Usuario,
            pwd,
            q.Carpeta,
            q.SoloClientesConocidos,
            q.EnviarAcuse,
            u = usuario
        });
    }

    /// <summary>
    /// Lists the 15 most recent e-mail receptions by IdRecepcion, mailbox-check rows included.
    /// Paginas, PaginasConDatos and FuentePdf are fixed constants.
    /// </summary>
    public static async Task<List<BuzonCorreoMensaje>> UltimosMensajesAsync(IDbConnection c)
        => (await c.QueryAsync<BuzonCorreoMensaje>("""
select top 15 r.FechaIngreso, r.Resultado, r.RemitenteCorreo, r.Asunto, r.EntradasId, '' as Paginas, 0 as PaginasConDatos, '' as FuentePdf
from ERPEnlace_OC_Recepcion r (nolock)
where r.CanalOrigen='Correo'
order by r.IdRecepcion desc
""")).ToList();

    /// <summary>
    /// A null error logs 'OK'. Any non-null error logs 'Error'. For example, "" gives 'Error' with
    /// MensajeError null through nullif, while "timeout" gives 'Error' with MensajeError "timeout".
    /// </summary>
    public static Task<int> RegistrarRevisionAsync(IDbConnection c, string? error)
        => c.ExecuteAsync("""
insert into ERPEnlace_OC_Recepcion
(FechaIngreso, CanalOrigen, RemitenteCorreo, CorreoMessageID, Asunto, ArchivosAdjuntos, Resultado, MensajeError)
values (getdate(), 'Correo', 'revisión buzón', '', '(revisión de buzón)', 0,
 case when @e is null then 'OK' else 'Error' end, nullif(@e, ''))
""", new { e = error });

    /// <summary>
    /// The result text goes into both Resultado and MensajeError, with zero attachments and
    /// RegistroEntradaID 0.
    /// </summary>
    public static Task<int> RegistrarFalloAsync(IDbConnection c, string mid, string remitente, string asunto, string resultado)
        => c.ExecuteAsync("""
insert into ERPEnlace_OC_Recepcion
(FechaIngreso, CanalOrigen, RemitenteCorreo, CorreoMessageID, Asunto, ArchivosAdjuntos, Resultado, MensajeError, RegistroEntradaID)
values (getdate(), 'Correo', @rem, @mid, @asu, 0, @res, @res, 0)
""", new { mid, rem = remitente, asu = asunto, res = resultado });

    /// <summary>
    /// Returns 1 when this message id is already logged with a non-'Error' result, otherwise 0. A
    /// message logged only as 'Error' therefore gives 0.
    /// </summary>
    public static Task<int> MensajeRegistradoAsync(IDbConnection c, string mid)
        => c.ExecuteScalarAsync<int>("select top 1 1 from ERPEnlace_OC_Recepcion (nolock) where CanalOrigen='Correo' and CorreoMessageID=@mid and Resultado<>'Error'", new { mid });

    /// <summary>
    /// An empty entradas is stored as null. MensajeError is null for 'OK' and otherwise repeats the
    /// result text.
    /// </summary>
    public static Task<int> RegistrarMensajeAsync(IDbConnection c, string mid, string remitente, string asunto, int adjuntos, string resultado, string entradas)
        => c.ExecuteAsync("""
insert into ERPEnlace_OC_Recepcion
(FechaIngreso, CanalOrigen, RemitenteCorreo, CorreoMessageID, Asunto, ArchivosAdjuntos, Resultado, EntradasId, MensajeError)
values (getdate(), 'Correo', @rem, @mid, @asu, @adj, @res,
 case when @ent <> '' then @ent else null end,
 case when @res = 'OK' then null else @res end)
""", new { mid, rem = remitente, asu = asunto, adj = adjuntos, res = resultado, ent = entradas });

    /// <summary>
    /// The caller must pass a pattern already escaped for LIKE with backslash as the escape
    /// character. It is matched against both Cliente and Proveedor e-mails, and union all keeps
    /// duplicates.
    /// </summary>
    public static Task<IEnumerable<string>> CorreosDeClientesAsync(IDbConnection c, string patronEscapado)
        => c.QueryAsync<string>("""
select email as direccion
from Cliente c (nolock)
where email like @e escape '\'
union all
select email from Proveedor p (nolock)
where email like @e escape '\'
""", new { e = patronEscapado });
}
