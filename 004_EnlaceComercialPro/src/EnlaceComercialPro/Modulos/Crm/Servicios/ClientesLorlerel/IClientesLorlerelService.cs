/*
 * Declares access to the external client catalogue: a free-text search, an exact-RFC search for
 * the companies module, and two link operations. The link operations mark a catalogue client as a
 * CRM prospect or company by its BusinessEntityID.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;

public interface IClientesLorlerelService
{
    /// <summary>Busca clientes LORLEREL (DB_COMERCIAL/dbo.Cliente) por nombre o RFC.</summary>
    Task<IReadOnlyList<ClienteBriteVextem>> BuscarAsync(string texto, int limite = 25);

    /// <summary>Busca clientes LORLEREL por RFC EXACTO canónico, sin matcheo
    /// por razón social — para el cotejo/autollenado del módulo Empresas.</summary>
    Task<IReadOnlyList<ClienteBriteVextem>> BuscarParaEmpresaAsync(string texto, int limite = 25);

    // Remate "fusión segura" del vínculo. Vincula SIEMPRE por BusinessEntityID (estable);
    // la clave secundaria es el RFC canónico. Solo MARCA el ID; NUNCA trae/fusiona datos
    // fiscales (el match por RFC solo pre-conoce, la confirmación es humana). Sellan
    // FusionadoPorUsuario/FusionadoEn. Reasignar = mover el ID (2.3). Estrategia de datos
    // = confirmación humana: no pisar en silencio.
    Task<int> VincularComoProspectoAsync(int businessEntityId, string usuario);
    /// <summary>
    /// Same contract as VincularComoProspectoAsync but targets a company record; both take the
    /// acting user for the stamp and return an int.
    /// </summary>
    Task<int> VincularComoEmpresaAsync(int businessEntityId, string usuario);
}
