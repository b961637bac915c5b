namespace EnlaceComercialPro;

public static class HttpContextIpExtensions
{
    /// <summary>Direccion del cliente, la misma que resuelve ClientIp.</summary>
    public static string GetClientIpAddress(this HttpContext context) => EnlaceComercialPro.Services.ClientIp.Resolve(context);
}
