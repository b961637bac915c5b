/*
 * Holds the CRM authorization policy names and a signed-token contract. The names are plain
 * strings sharing a "Crm." prefix, so a policy must be required with the same constant it was
 * registered under. The token contract wraps a string payload, and Generar takes an optional
 * lifetime.
 */
using System;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

/// <summary>
/// Autorización normalizada de CRM: políticas con una sola fuente de
/// verdad. En desarrollo (Autenticacion.Requerida=false) se conceden todas para
/// no romper el trabajo local; en producción la ley son los roles del claim
/// 'Rol' (SuperUsuario = SistemaAdmin; Preventa = escritura; resto solo
/// lectura). Convive con los etiquetados "App.CRM" legacy.
/// </summary>
public static class CrmPolicies
{
    public const string HelpDeskRead = "Crm.HelpDeskRead";
    public const string HelpDeskWrite = "Crm.HelpDeskWrite";
    public const string HelpDeskAdmin = "Crm.HelpDeskAdmin";
    public const string CrmRead = "Crm.Read";
    public const string CrmWrite = "Crm.Write";
    public const string SistemaAdmin = "Crm.SistemaAdmin";
    public const string LicenciasRead = "Crm.LicenciasRead";
    public const string LicenciasWrite = "Crm.LicenciasWrite";
    // Lectura del control de licencias (MK/terminales/BD) desde el CRM.
    public const string ConfiguracionRead = "Crm.ConfiguracionRead";
    // Pestaña y API ClientesLorlerel (detalle fiscal LORLEREL).
    public const string ClientesLorlerel = "Crm.ClientesLorlerel";
    public const string Read = CrmRead;
    public const string Write = CrmWrite;
    public const string EditarTodos = "Crm.EditarTodos";
    public const string AdministrarCierresComerciales = "Crm.AdministrarCierresComerciales";
    public const string Adjuntar = "Crm.Adjuntar";
    public const string BorrarAdjunto = "Crm.BorrarAdjunto";
    public const string VerAuditoria = "Crm.VerAuditoria";
    public const string ConfigurarGoogle = "Crm.ConfigurarGoogle";
    public const string VerConfiguracion = "Crm.VerConfiguracion";
    public const string VerPostVenta = "Crm.VerPostVenta";
}

public interface ISignedTokenService
{
    string Generar(string payload, TimeSpan? vigencia = null);
    /// <summary>
    /// Follows the try pattern: payload is the out result, and callers should read it only after a
    /// true return.
    /// </summary>
    bool Validar(string token, out string payload);
}
