/*
 * A plain result object with settable properties and no logic of its own. Callers set the flags to
 * say whether a prospect is linked, was already linked, or needs a new registration.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    /// <summary>Resultado de pedir la validación/vínculo de un prospecto con el bridge.</summary>
    public class VinculoResultado
    {
        public bool Ok { get; set; }
        /// <summary>True si quedó vinculado al bridge (existente o dado de alta).</summary>
        public bool Vinculado { get; set; }
        /// <summary>True si ya estaba vinculado/dado de alta antes de esta operación.</summary>
        public bool YaVinculado { get; set; }
        /// <summary>True si no existe y hay que capturarlo con un alta nueva en el bridge.</summary>
        public bool NecesitaAlta { get; set; }
        /// <summary>
        /// This is a nullable int, while EmpresaOrigenId in the backfill is handled as text.
        /// </summary>
        public int? IdEmpresa { get; set; }
        public int? BusinessEntityID { get; set; }
        public string? RazonSocial { get; set; }
        public string? Mensaje { get; set; }
        /// <summary>Datos mínimos para prellenar el alta cuando NecesitaAlta=true.</summary>
        public object? Prefill { get; set; }
    }
}
