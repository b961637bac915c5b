/*
 * Row models for the supervisor maintenance screen: departments with counts of the leaders under
 * them, employees eligible to become supervisors, and supervised employees with their assigned
 * leader. None holds logic, and every string property starts null on a new row.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos;

/// <summary>
/// Supervisor en la pantalla de supervisores (mantenimiento QuareNo).
/// </summary>
public class SupervisorDepartamento
{
    public int Id { get; set; }
    /// <summary>Número del departamento en el catálogo auxiliar.</summary>
    public int? Num { get; set; }
    public string Nombre { get; set; }
    /// <summary>Personas a su cargo (líderes de célula asociados).</summary>
    public int N { get; set; }
    /// <summary>Líderes de célula asociados con sueldo.</summary>
    public int ConLider { get; set; }
}

/// <summary>
/// Empleado candidato a supervisor.
/// </summary>
public class SupervisorCandidato
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public string Puesto { get; set; }
    /// <summary>
    /// Non-nullable, unlike SupervisorDepartamento.Num, so a new row reads 0 here until it is
    /// filled.
    /// </summary>
    public int NumDepto { get; set; }
    public string Depto { get; set; }
}

/// <summary>
/// Empleado de un departamento bajo supervisión (con su líder asignado).
/// </summary>
public class SupervisorEmpleado
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public string Puesto { get; set; }
    /// <summary>
    /// A new row has IdLider 0 and LiderNombre null until both are set.
    /// </summary>
    public int IdLider { get; set; }
    public string LiderNombre { get; set; }
}
