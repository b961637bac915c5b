/*
 * The answer an AI client gives when its provider call fails, in the same JSON error form the other
 * clients answer (GroqService). Written from its callers (ClaudeService).
 */
namespace EnlaceComercialPro.Services;

public static class IACircuitBreaker
{
    public const string MsgCaido = "{\"error\": \"ia_no_disponible\"}";
}
