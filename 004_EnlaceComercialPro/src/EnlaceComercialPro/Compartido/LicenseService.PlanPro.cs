/*
 * The plan name under which a trial licence keeps its blocked modules (RequiresModuleAttribute).
 * Written from its caller.
 */
namespace SynoBex.Services;

internal partial class LicenseService
{
    public const string PlanPro = "PRO";
}
