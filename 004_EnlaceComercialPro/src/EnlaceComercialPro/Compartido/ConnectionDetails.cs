/*
 * The calling operation and its correlation id for the log lines of one flow (older
 * FacturasSDKController.ClienteYReenvio.cs, reenviar-factura), written from that caller: SetCallerApp opens a scope
 * with a new 8-character id that follows the async flow; disposing it restores the outer scope.
 * CorrelationId is "-" outside any scope.
 */
namespace EnlaceComercialPro.Services;

public static class ConnectionDetails
{
    private static readonly AsyncLocal<(string App, string Id)?> _actual = new();

    public static string? CallerApp => _actual.Value?.App;

    public static string CorrelationId => _actual.Value?.Id ?? "-";

    public static IDisposable SetCallerApp(string app)
    {
        var anterior = _actual.Value;
        _actual.Value = (app, Guid.NewGuid().ToString("N")[..8]);
        return new Ambito(anterior);
    }

    private sealed class Ambito((string App, string Id)? anterior) : IDisposable
    {
        public void Dispose() => _actual.Value = anterior;
    }
}
