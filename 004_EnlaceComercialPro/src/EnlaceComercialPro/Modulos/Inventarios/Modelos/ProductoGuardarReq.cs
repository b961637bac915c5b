/*
 * Defines the models used when saving or deleting a product or setting a customer price. Every
 * save-request field goes through LaxStringJsonConverter, so a client may send a string, number,
 * boolean or null and the request holds only text or null. ProductoCapturado holds the typed form,
 * ProductoGuardarPrevio the stored state and ResultadoCatalogo a status and message, where 1 means
 * success.
 */
using System;
using System.Buffers;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace EnlaceComercialPro.Modulos.Inventarios.Modelos;

/// <summary>Conversor que acepta JSON string o number y lo normaliza a C# string.</summary>
public sealed class LaxStringJsonConverter : JsonConverter<string?>
{
    /// <summary>
    /// Maps each scalar token to its text form. Objects, arrays and other tokens throw
    /// JsonException, which fails deserialization of the whole request.
    /// </summary>
    public override string? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options) =>
        reader.TokenType switch
        {
            JsonTokenType.Null => null,
            JsonTokenType.String => reader.GetString(),
            JsonTokenType.True => "true",
            JsonTokenType.False => "false",
            JsonTokenType.Number => System.Text.Encoding.UTF8.GetString(
                reader.HasValueSequence
                    ? reader.ValueSequence.ToArray()
                    : reader.ValueSpan.ToArray()),
            _ => throw new JsonException("Tipo inesperado para campo de producto")
        };

    /// <summary>
    /// Always writes a JSON string, so a number that was read comes back out quoted: 5 serializes
    /// as "5".
    /// </summary>
    public override void Write(Utf8JsonWriter writer, string? value, JsonSerializerOptions options)
    {
        if (value is null)
            writer.WriteNullValue();
        else
            writer.WriteStringValue(value);
    }
}

public sealed class PrecioClienteReq
{
    public long CustomerId { get; set; }
    public decimal Precio { get; set; }
}

public sealed class ProductoGuardarReq
{
    /// <summary>
    /// A field absent from the JSON stays null, while a JSON empty string stays empty.
    /// </summary>
    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? ProductId { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? Codigo { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? Nombre { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? Precio { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? FamiliaId { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? ClaveSat { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? ClaveUnidad { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? Disponible { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? VentaNegativo { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? TipoId { get; set; }

    [JsonConverter(typeof(LaxStringJsonConverter))]
    public string? ImpuestoId { get; set; }
}

/// <summary>Producto actual antes de mutar (para bitácora).</summary>
public sealed class ProductoGuardarPrevio
{
    public long ProductID { get; set; }
    public string? ProductKey { get; set; }
    public string? ProductName { get; set; }
    public double? PriceList  { get; set; }
    public string? Category1 { get; set; }
    public string? ClaveProdServ { get; set; }
    public string? ClaveUnidad { get; set; }
    public bool? AvailableForSale { get; set; }
    public bool? CanSaleNegative { get; set; }
    public long? TaxTypeID { get; set; }
    public DateTime? DeletedOn { get; set; }
}

/// <summary>Payload normalizado — inmutable y estructuralmente comparable.</summary>
public sealed record ProductoCapturado(
    long ProductId,
    string Codigo, string Nombre, string Familia,
    string ClaveSat, string ClaveUnidad,
    decimal Precio, bool Disponible, bool VentaNegativo, int Tipo, long? ImpuestoId)
{
    /// <summary>
    /// A positive id marks an edit of an existing product, and zero or a negative id means a new
    /// one.
    /// </summary>
    public bool EsEdicion => ProductId > 0;
}

/// <summary>Resultado de guardar / eliminar / precio cliente.</summary>
public sealed record ResultadoCatalogo(int Status, string Mensaje, long ProductId = 0)
{
    public bool Ok => Status == 200;
    /// <summary>
    /// Leaves ProductId at its default of 0, so results built here never carry a product id.
    /// </summary>
    public static ResultadoCatalogo Error(int status, string mensaje) => new(status, mensaje);
}
