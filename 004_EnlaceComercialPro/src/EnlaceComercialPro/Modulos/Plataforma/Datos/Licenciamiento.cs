using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Datos de licenciamiento que el portal lee de archivos configurados.</summary>
public static class Licenciamiento
{
    /// <summary>Archivo JSON del contacto del proveedor: { "Rfc": "...", "RazonSocial": "..." }.</summary>
    public static class ContactoProveedor
    {
        public static async Task<(string Rfc, string RazonSocial)> LeerAsync(string archivo)
        {
            await using var s = File.OpenRead(archivo);
            using var doc = await JsonDocument.ParseAsync(s);
            string Campo(string n) => doc.RootElement.TryGetProperty(n, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : "";
            return (Campo("Rfc"), Campo("RazonSocial"));
        }
    }
}
