/*
 * Carries the single company id picked from the operator pool, with no default.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Cuerpo de la solicitud para seleccionar empresa del pool operador.
    /// </summary>
    public sealed class SelectEmpresaPoolRequest
    {
        public string EmpresaId { get; set; }
    }
}
