/*
 * Request body that carries a single enabled flag to set.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class MovilHabilitarReq
{
    public bool Habilitado { get; set; }
}
