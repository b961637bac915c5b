/*
 * Data shapes for searching and merging duplicate prospects, with no logic of their own.
 * DedupQuery carries the contact fields to look for. DupCandidato is one matching prospect with a
 * Score and a Motivo text. FusionResult is the outcome of a merge, with the surviving prospect's
 * ID.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dedup
{
    public class DedupQuery
    {
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public string? Rfc { get; set; }
        public string? Empresa { get; set; }
        public string? Nombre { get; set; }
    }

    public class DupCandidato
    {
        public int IdProspecto { get; set; }
        public string? Nombre { get; set; }
        public string? Empresa { get; set; }
        public string? Correo { get; set; }
        public string? Telefono { get; set; }
        public string? RFC { get; set; }
        public string? Estatus { get; set; }
        public string? AsignadoA { get; set; }
        public int? BusinessEntityID { get; set; }
        public int Score { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public string Motivo { get; set; } = "";
    }

    public class FusionResult
    {
        public bool Ok { get; set; }
        public string? Error { get; set; }
        public int SobrevivienteId { get; set; }
    }
}
