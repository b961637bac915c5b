/*
 * Names the CRM authorization policies as string constants: help-desk read, write and admin,
 * general CRM read and write, and system administration.
 */
namespace EnlaceComercialPro.Services.Crm.Auth;

public static class CrmPolicies
{
    public const string HelpDeskRead = "Crm.HelpDeskRead";
    public const string HelpDeskWrite = "Crm.HelpDeskWrite";
    public const string HelpDeskAdmin = "Crm.HelpDeskAdmin";
    public const string CrmRead = "Crm.Read";
    public const string CrmWrite = "Crm.Write";
    public const string SistemaAdmin = "Crm.SistemaAdmin";
}
