namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Fila de tba_TeamEmpresa.
    /// </summary>
    public class MiembroTeamDto
    {
        /// <summary>
        /// Id del miembro del team. PK.
        /// </summary>
        public int IdMiembro { get; set; }

        /// <summary>
        /// Id de empresa.
        /// </summary>
        public int IdEmpresa { get; set; }

        /// <summary>
        /// Usuario asignado.
        /// </summary>
        public string Usuario { get; set; } = "";

        /// <summary>
        /// Rol en el equipo.
        /// </summary>
        public string RolEnEquipo { get; set; } = "Vendedor";

        /// <summary>
        /// True si el usuario es el principal de la empresa.
        /// </summary>
        public bool EsPrincipal { get; set; }

        /// <summary>
        /// Fecha en que se sumo al team.
        /// </summary>
        public DateTime FechaAlta { get; set; }

        /// <summary>
        /// Notas libres.
        /// </summary>
        public string? Notas { get; set; }
    }

    /// <summary>
    /// Request para agregar usuario al team.
    /// </summary>
    public class AgregarMiembroTeamReq
    {
        /// <summary>
        /// Usuario a sumar.
        /// </summary>
        public string Usuario { get; set; } = "";

        /// <summary>
        /// Rol en el equipo. Default Vendedor.
        /// </summary>
        public string RolEnEquipo { get; set; } = "Vendedor";

        /// <summary>
        /// True si lo marcas como responsable principal.
        /// </summary>
        public bool EsPrincipal { get; set; }

        /// <summary>
        /// Notas.
        /// </summary>
        public string? Notas { get; set; }
    }
}
