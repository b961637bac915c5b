/*
 * Declares contacts that hang from either a company or a prospect. Reads take an optional soloDe,
 * but GuardarAsync and EliminarAsync do not. Callers therefore run PuedeSobreContactoAsync and
 * PuedeSobreDestinoAsync first to keep an operator inside their own records.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contactos;

public interface IContactosService
{
    /// <summary>Lista contactos con filtro de texto; opcionalmente por empresa o prospecto.</summary>
    Task<IEnumerable<ContactoFull>> ListarAsync(
        string? texto, int? idEmpresa, int? idProspecto, string? soloDe = null);

    Task<ContactoFull?> GetAsync(int idContacto, string? soloDe = null);
    /// <summary>
    /// The request carries no soloDe, so ownership checks happen before this call; it returns an
    /// int.
    /// </summary>
    Task<int> GuardarAsync(ContactoReq req);
    Task EliminarAsync(int idContacto);

    /// <summary>
    /// Marca este contacto como principal para su parent (empresa/prospecto).
    /// Al menos uno debe ser principal en cada parent — al guardar el primero
    /// queda como principal por defecto.
    /// </summary>
    Task MarcarPrincipalAsync(int idContacto);

    /// <summary>Anti-fuga: el contacto visible al operador (soloDe, null = admin).
    /// Partimos de la definición de "lo suyo": propietario del prospecto padre o vía la
    /// empresa que SÍ verá. Un contacto ajeno no se puede consultar, editar ni borrar.</summary>
    Task<bool> PuedeSobreContactoAsync(int idContacto, string? soloDe);

    /// <summary>Anti-fuga: el padre destino (empresa/prospecto) es del operador
    /// (soloDe, null = admin). Al guardar, su Usuario NO puede cambiar: solo se reasigna si
    /// el destino sigue siendo suyo — si no, un contacto legítimo se volcaría a otro owner.</summary>
    Task<bool> PuedeSobreDestinoAsync(int? idEmpresa, int? idProspecto, string? soloDe);
}
