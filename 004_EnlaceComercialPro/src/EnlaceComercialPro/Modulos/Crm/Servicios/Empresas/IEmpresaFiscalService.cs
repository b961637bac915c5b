using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

/// <summary>Identidad fiscal ACTUAL de una empresa, centralizada APENAS en
/// DB_ComercialEmpresa.dbo.Empresas (la tabla gemela DB_Control.dbo.Empresas está muerta
/// y no se lee). La del prospecto CONGELADA de cada CFDI es fiscalidad del lado de
/// Cotizaciones — intacta, no se toca aquí.</summary>
public interface IEmpresaFiscalService
{
    /// <summary>Fiscales actuales de la empresa; los campos vienen null si aún no tiene
    /// (no hay columna en Empresas) — el contrato de atendible cae al registro.</summary>
    Task<EmpresaFiscalDto> GetFiscalAsync(int idEmpresa);
}
