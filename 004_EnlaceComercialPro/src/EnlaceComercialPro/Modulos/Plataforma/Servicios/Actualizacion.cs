/*
 * Two enums: the phase an app update is in, and what kind of update request was made.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public enum FaseActualizacion
{
    SinRevisar,
    Revisando,
    AlDia,
    Descargando,
    Lista,
    Instalando,
    Error
}

public enum PedidoActualizacion
{
    Automatico,
    Buscar,
    Instalar
}
