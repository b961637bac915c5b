namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

/// <summary>
/// Contexto de una llamada de Ventas Móvil: identidad del usuario, dispositivo, empresa,
/// indicador de administrador, sucursal del usuario e IP de origen.
/// </summary>
public sealed record ContextoMovil(
    int IdUsuario,
    string Usuario,
    int DispositivoId,
    string Empresa,
    bool EsAdmin,
    int SucursalId,
    string Ip);
