/*
 * Defines the row shape for an importable accounting-system customer, already matched against
 * existing prospects and companies so the screen can show each row's state without another pass.
 * It also defines a sealed exception that carries a user-facing import error message.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel
{
    /// <summary>
    /// Un cliente lorlerel importable al CRM. Ya viene clasificado contra los
    /// prospectos y empresas CRM existentes, para que la pantalla
    /// pinte cada fila el color/estado correcto sin hacer otra pasada sobre
    /// la respuesta.
    /// </summary>
    public class ClienteBriteVextem
    {
        public int BusinessEntityID { get; set; }

        /// <summary>
        /// Defaults to an empty string, unlike the other text fields, which start as null.
        /// </summary>
        public string Nombre { get; set; } = "";

        public string RFC { get; set; }

        public string Email { get; set; }

        public string Telefono { get; set; }

        public string Ciudad { get; set; }

        public string CompanyTypeName { get; set; }

        public bool EstaBloqueado { get; set; }

        /// <summary>Ya es prospecto CRM (misma regla que ClienteEmpresaReconcilia de lorlerel).</summary>
        public bool YaEsProspecto { get; set; }

        /// <summary>
        /// Paired with YaEsProspecto; null means no existing prospect id is given.
        /// </summary>
        public int? IdProspectoExistente { get; set; }

        public bool YaEsEmpresa { get; set; }

        public int? IdEmpresaExistente { get; set; }
    }

    /// <summary>
    /// Error funcional de la importacion de clientes lorlerel (opcion invalida,
    /// nada seleccionado, modo de importacion incoherente con la decision por
    /// cliente): un mensaje claro para el usuario, no un punto a debuggear,
    /// igual que OportunidadAsignacionException.
    /// </summary>
    public sealed class ClientesLorlerelAvisoException : InvalidOperationException
    {
        /// <summary>
        /// The message is passed unchanged to the base exception, to be shown to the user as it is.
        /// </summary>
        public ClientesLorlerelAvisoException(string mensaje) : base(mensaje)
        {
        }
    }
}
