/*
 * Contract for printable document templates. Printing asks for the default template of a document
 * type and uses the legacy layout when it gets null. The editor side lists, loads, saves, deletes
 * and picks the default, and SetPredeterminadaAsync keeps one default per type by clearing the
 * others.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public interface IPlantillaDocService
{
    /// <summary>
    /// Devuelve la plantilla a usar al imprimir un doc. Si no hay plantilla
    /// marcada como predeterminada para ese tipo, retorna null y el caller
    /// debe usar el diseño legacy del backend .NET. Si hay predeterminada,
    /// retorna la plantilla (con htmlScriban = "" si solo tiene Excel base).
    /// </summary>
    Task<DocPlantilla?> ResolverPredeterminadaAsync(string tipoDocumento);

    /// <summary>Lista todas las plantillas de un tipo (para el dropdown del editor).</summary>
    Task<IEnumerable<DocPlantilla>> ListarAsync(string tipoDocumento);

    /// <summary>Plantilla por Id (con BaseExcel BLOB cargado).</summary>
    Task<DocPlantilla?> GetAsync(int id);

    /// <summary>Crea o actualiza. Devuelve el Id de la plantilla guardada.</summary>
    Task<int> GuardarAsync(DocPlantillaReq req, string usuario);

    /// <summary>
    /// Deletes by Id only and returns nothing, so a caller cannot tell from the result whether a
    /// template existed.
    /// </summary>
    Task EliminarAsync(int id);

    /// <summary>
    /// Marca una plantilla como predeterminada y desmarca las demás del
    /// mismo TipoDocumento.
    /// </summary>
    Task SetPredeterminadaAsync(int id, string usuario);
}
