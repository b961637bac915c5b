/*
 * Contract that validates one XLS emission stream against a set of PDF cedulas, each given as
 * bytes with a file name.
 */
using SynoBex.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>Validador SUA pre-envío: la emisión (XLS) contra las cédulas (PDF, como lista de bytes).</summary>
public interface IValidadorSuaService
{
    Task<ValidacionSuaResultado> ValidarAsync(Stream emisionXls, string nombreXls, IEnumerable<(byte[] bytes, string nombre)> cedulasPdf);
}
