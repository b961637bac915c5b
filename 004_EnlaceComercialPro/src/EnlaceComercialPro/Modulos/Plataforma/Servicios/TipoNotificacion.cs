namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Catálogo de tipos de notificación con su etiqueta y grupo (pilar) para UI.
/// El código corto va en Comercial_SYSNotificaciones.Tipo.
/// </summary>
public sealed record TipoNotificacion(string Codigo, string Grupo, string Nombre, bool CorreoPorDefecto = false);

public static class TiposNotificacion
{
    /// <summary>
    /// Enumeration order is the order written here. Only four entries turn e-mail on by default;
    /// the rest keep the record's false default.
    /// </summary>
    public static readonly IReadOnlyList<TipoNotificacion> Todos = new[]
    {
        new TipoNotificacion("PROYECTO_CREADO", "Proyectos", "Proyecto creado"),
        new TipoNotificacion("PROYECTO_ACTUALIZADO", "Proyectos", "Proyecto actualizado"),
        new TipoNotificacion("PROYECTO_CERRADO", "Proyectos", "Proyecto cerrado"),
        new TipoNotificacion("COLABORADOR_AGREGADO", "Proyectos", "Colaborador agregado a proyecto"),
        new TipoNotificacion("COLABORADOR_REMOVIDO", "Proyectos", "Colaborador removido de proyecto", CorreoPorDefecto: true),
        new TipoNotificacion("TAREA_ASIGNADA", "Proyectos", "Tarea asignada"),
        new TipoNotificacion("TAREA_COMPLETADA", "Proyectos", "Tarea completada"),
        new TipoNotificacion("TAREA_CERRADA", "Proyectos", "Tarea cerrada"),
        new TipoNotificacion("COMENTARIO_NUEVO", "Proyectos", "Comentario nuevo"),
        new TipoNotificacion("SOLICITUD_NUEVA", "Operativo", "Nueva solicitud recibida", CorreoPorDefecto: true),
        new TipoNotificacion("SOLICITUD_SEGUIMIENTO", "Operativo", "Solicitud con seguimiento", CorreoPorDefecto: true),
        new TipoNotificacion("BLOQUEO_RECORDATORIO", "Operativo", "Recordatorio de bloqueo a validador", CorreoPorDefecto: true),
        new TipoNotificacion("BLOQUEO_CIERRE_SUBIDA", "Operativo", "Cierre de bloqueo para subir info"),
        new TipoNotificacion("BLOQUEO_CIERRE_VALIDACION", "Operativo", "Cierre de bloqueo para validar"),
        new TipoNotificacion("UPLOAD_NUEVA_SOLICITUD", "Operativo", "Nueva solicitud de upload"),
        new TipoNotificacion("UPLOAD_SOLICITUD_VENCIDA", "Operativo", "Solicitud de upload vencida"),
        new TipoNotificacion("UPLOAD_RECORDATORIO", "Operativo", "Recordatorio de carga de archivo"),
        new TipoNotificacion("UPLOAD_RECORDATORIO_CONTINUO", "Operativo", "Recordatorio continuo de upload"),
        new TipoNotificacion("UPLOAD_RECARGA_AUDITOR", "Operativo", "Recarga de archivo por auditor"),
        new TipoNotificacion("UPLOAD_RECARGA_COORDINADOR", "Operativo", "Recarga de archivo por coordinador"),
        new TipoNotificacion("ADMIN_TICKET_RESUELTO", "Operativo", "Ticket de administración resuelto"),
        new TipoNotificacion("ADMIN_TICKET_NUEVO_RESPONSABLE", "Operativo", "Ticket con responsable activo asignado"),
        new TipoNotificacion("ADMIN_SOLICITUD_VENCIDA", "Operativo", "Solicitud de admin vencida"),
        new TipoNotificacion("ADMIN_CONTRAPARTE_AGREGADA", "Contratos", "Contraparte agregada a contrato"),
        new TipoNotificacion("CONTRATO_CREADO", "Contratos", "Contrato creado"),
    };

    private static readonly Dictionary<string, TipoNotificacion> porCodigo = Todos.ToDictionary(t => t.Codigo, StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// The null check comes first because the dictionary throws on a null key. Matching ignores
    /// case, so "proyecto_creado" exists.
    /// </summary>
    public static bool Existe(string codigo)
        => codigo is not null && porCodigo.ContainsKey(codigo);

    /// <summary>
    /// "SOLICITUD_NUEVA" gives true, while "TAREA_ASIGNADA" and an unknown "NO_EXISTE" both give
    /// false, so callers cannot tell them apart here.
    /// </summary>
    public static bool CorreoPorDefecto(string codigo)
        => codigo is not null && porCodigo.TryGetValue(codigo, out var meta) && meta.CorreoPorDefecto;
}
