/*
 * Carries the database name and data source that identify the company to switch to.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Cuerpo de la solicitud para cambiar de empresa.
    /// </summary>
    public sealed class SwitchEmpresaRequest
    {
        public string DbName { get; set; }
        public string DataSource { get; set; }
    }
}
