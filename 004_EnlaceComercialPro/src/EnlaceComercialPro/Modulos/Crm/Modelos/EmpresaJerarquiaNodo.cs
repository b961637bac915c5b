namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Nodo de jerarquia parent-child. Forma un árbol usando EmpresaPadreID.
    /// </summary>
    public class EmpresaJerarquiaNodo
    {
        /// <summary>
        /// Id de empresa.
        /// </summary>
        public int IdEmpresa { get; set; }

        /// <summary>
        /// Id de empresa padre. Null si es raiz.
        /// </summary>
        public int? IdEmpresaPadre { get; set; }

        /// <summary>
        /// Razon social.
        /// </summary>
        public string RazonSocial { get; set; } = "";

        /// <summary>
        /// RFC.
        /// </summary>
        public string? RFC { get; set; }

        /// <summary>
        /// Sector.
        /// </summary>
        public string? Sector { get; set; }

        /// <summary>
        /// Profundidad dentro del arbol. 0 es la entidad seleccionada, 1 sus hijos, etc.
        /// </summary>
        public int Profundidad { get; set; }

        /// <summary>
        /// Hijos directos del nodo. Se llena en el endpoint para construir el subarbol anidado.
        /// </summary>
        public List<EmpresaJerarquiaNodo> Hijos { get; set; } = new();
    }

    /// <summary>
    /// Request para cambiar padre de una empresa.
    /// </summary>
    public class CambiarPadreReq
    {
        /// <summary>
        /// Nuevo id de empresa padre. Null para hacer raiz.
        /// </summary>
        public int? IdEmpresaPadre { get; set; }
    }
}
