// ============================================================
// Exceptions — errores de domínio da integração contábil.
//
// Três erros possíveis de acontecer em produção:
//  - Tabelas do ERP ausentes (módulo contábil não instalado por assinatura).
//  - Conta de configuração não encontrada (nombre errado no ERP, falta de catálogo).
//  - Póliza desequilibrada (bug ou combinação imprevista de doc sêrie+tipo).
// ============================================================

namespace EnlaceComercialPro.Services.Contabilidad;

/// <summary>
/// Póliza com a soma dos débitos diferente da soma dos créditos.
/// Protege contra publicação quebrada — nunca deveria acontecer se o
/// modelo de contas estiver correto, mas vale o check explícito.
/// </summary>
public class PolizaDescuadradaException : Exception
{
    /// <summary>
    /// Read-only totals for the rejected entry: SumaDebe is the debit side, SumaHaber the credit
    /// side, and Diferencia the gap between them.
    /// </summary>
    public decimal SumaDebe { get; }
    public decimal SumaHaber { get; }
    public decimal Diferencia { get; }

    /// <summary>
    /// The second overload keeps the underlying exception as InnerException, so the original cause
    /// stays available to the handler.
    /// </summary>
    public PolizaDescuadradaException(decimal sumaDebe, decimal sumaHaber)
        : base($"Póliza descuadrada. Debe: {sumaDebe:F2}, Haber: {sumaHaber:F2}, Diferencia: {sumaDebe - sumaHaber:F2}")
    { SumaDebe = sumaDebe; SumaHaber = sumaHaber; Diferencia = sumaDebe - sumaHaber; }
    public PolizaDescuadradaException(decimal sumaDebe, decimal sumaHaber, string detalle)
        : base($"Póliza descuadrada. Debe: {sumaDebe:F2}, Haber: {sumaHaber:F2}, Diferencia: {sumaDebe - sumaHaber:F2} | Líneas: {detalle}")
    { SumaDebe = sumaDebe; SumaHaber = sumaHaber; Diferencia = sumaDebe - sumaHaber; }
    public PolizaDescuadradaException(string message) : base(message) { }
    public PolizaDescuadradaException(string message, Exception inner) : base(message, inner) { }
}

/// <summary>
/// Já existe uma xEncPolizaContable pra esse DocumentId (IdDocumento do app).
/// Use a versão Reverter antes de tentar reemitir.
/// </summary>
public class PolizaYaExisteException : Exception
{
    /// <summary>
    /// The already posted app document, and the existing entry found for it, are both exposed
    /// read-only to callers.
    /// </summary>
    public long DocumentId { get; }
    public long PolizaExistenteId { get; }

    public PolizaYaExisteException(long documentId, long polizaExistenteId)
        : base($"El documento {documentId} ya tiene póliza generada (PolizaID: {polizaExistenteId}).")
    { DocumentId = documentId; PolizaExistenteId = polizaExistenteId; }
    public PolizaYaExisteException(string message) : base(message) { }
}

/// <summary>
/// Erro de configuração — conta/natureza não encontrada no ERP.
/// </summary>
public class PolizaConfiguracionException : Exception
{
    /// <summary>
    /// Carries only a message, so the text itself must name the missing account or nature.
    /// </summary>
    public PolizaConfiguracionException(string message) : base(message) { }
}
