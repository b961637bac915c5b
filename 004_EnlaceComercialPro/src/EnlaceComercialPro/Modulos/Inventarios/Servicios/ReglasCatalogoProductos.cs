/*
 * Fixed rules for the product form, per-customer prices, catalogue search and bridge stock data.
 * Validar trims and checks each field in a fixed order and stops at the first failure, returning a
 * message for the operator. It produces a ProductoCapturado only when every check passes. The
 * other members are small helpers: lax boolean parsing, default unit keys per product type,
 * telling a family id from a family name, LIKE pattern escaping and parsing a stock map.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Shared;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ReglasCatalogoProductos
{
    /// <summary>producttype del Bridge.</summary>
    public const int TipoProducto = 1;
    /// <summary>producttype del Bridge. Servicio, sin inventario.</summary>
    public const int TipoServicio = 4;

    /// <summary>
    /// These limits are compared against trimmed lengths, and Validar repeats 30, 250 and 150 in
    /// its messages, so a limit and its message must change together.
    /// </summary>
    public const int MaxCodigo = 30;
    public const int MaxNombre = 250;
    public const int MaxFamilia = 150;
    public const int MaxBusqueda = 60;
    public const int MinBusqueda = 2;

    /// <summary>Tope del precio que se acepta en la captura.</summary>
    public const decimal PrecioMaximo = 50_000_000m;

    /// <summary>Lectura de un booleano proveniente de un formulario HTML.</summary>
    /// <remarks>NO es <c>bool.TryParse</c>: un campo vacio se lee como false y se aceptan
    /// varias formas de escribir si o no.</remarks>
    /// <returns><c>null</c> solo si el valor no es ninguna de las formas conocidas.</returns>
    public static bool? ParseBoolLax(string? s)
    {
        // Example: " YES " becomes "yes" and reads as true, null reads as false, and "2" gives
        // null.
        var v = (s ?? "").Trim().ToLowerInvariant();
        if (v.Length == 0 || v == "false" || v == "no" || v == "off") return false;
        if (v == "true" || v == "1" || v == "on" || v == "yes" || v == "si") return true;
        return null;
    }

    /// <summary>Caracteres de control en texto escrito por el operador.</summary>
    public static bool TieneControl(string s) => s.Any(char.IsControl);

    /// <summary>Clave de unidad SAT por omision segun el tipo: servicio o producto.</summary>
    public static string ClaveUnidadPorOmision(int tipo) => tipo == ReglasCatalogoProductos.TipoServicio ? "E48" : "H87";

    /// <summary>Nombre de la <see cref="ClaveUnidadPorOmision"/>.</summary>
    public static string UnidadPorOmision(int tipo) => tipo == ReglasCatalogoProductos.TipoServicio ? "Unidad de servicio" : "Unidad";

    /// <summary>La familia llega como id numerico cuando viene del selector del Bridge; si no, es su nombre.</summary>
    public static bool FamiliaEsId(string familia, out long id)
    {
        id = 0;
        // The digit check rejects forms long.TryParse would accept, such as "-5" or "+7". A digit
        // string too long for a long makes TryParse fail, leaving id at 0 and the result false.
        return familia.Length > 0 && familia.All(char.IsDigit) && long.TryParse(familia, out id);
    }

    /// <summary>Validacion de lo capturado en el formulario del alta o la edicion de un producto.
    /// Devuelve el error para el operador o null si pasa; en el segundo caso,
    /// <paramref name="producto"/> queda listo (codigo y nombre sin blancos en los extremos,
    /// precio redondeado a 6 decimales).</summary>
    public static string? Validar(ProductoGuardarReq req, out ProductoCapturado producto)
    {
        // Assigned so the out parameter is set on every early return. Callers may use producto
        // only when the result is null.
        producto = null!;
        // ProductId > 0 es edicion; el alta manda vacio.
        long productId = 0;
        // A blank or "0" id means a new product, while non-numeric or negative ids are rejected.
        if (!string.IsNullOrWhiteSpace(req.ProductId) &&
            (!long.TryParse(req.ProductId.Trim(), out productId) || productId < 0))
            return "El identificador del producto que mando el formulario no es valido.";
        var esEdicion = productId > 0;
        var codigo = (req.Codigo ?? "").Trim();
        var nombre = (req.Nombre ?? "").Trim();
        var familia = (req.FamiliaId ?? "").Trim();
        if (familia == ShareConstants.Common.OPCION_SIN_FAMILIA) familia = "";
        var claveSat = (req.ClaveSat ?? "").Trim();
        var claveUnidad = (req.ClaveUnidad ?? "").Trim().ToUpperInvariant();

        // When editing, an empty code passes, while a new product must have one.
        if (codigo.Length == 0 && !esEdicion) return "Falta el codigo del producto";
        if (codigo.Length > MaxCodigo) return "El codigo se pasa de 30 caracteres";
        if (TieneControl(codigo) || codigo.IndexOfAny(['<', '>', '"', '\'']) >= 0)
            return "El codigo no puede llevar espacios ni caracteres especiales";
        if (nombre.Length == 0) return "Falta el nombre del producto";
        if (nombre.Length > MaxNombre) return "El nombre se pasa de 250 caracteres";
        if (TieneControl(nombre)) return "El nombre no acepta los caracteres '<' ni '>'";
        if (familia.Length > MaxFamilia || TieneControl(familia))
            return "La familia no puede pasar de 150 caracteres ni llevar '<' '>'";
        // A blank price stays 0. Invariant culture with NumberStyles.Number takes "1,234.5" as
        // 1234.5, with the comma as a thousands separator.
        decimal precio = 0m;
        if (!string.IsNullOrWhiteSpace(req.Precio) &&
            !decimal.TryParse(req.Precio.Trim(), System.Globalization.NumberStyles.Number,
                System.Globalization.CultureInfo.InvariantCulture, out precio))
            return "El precio no es numerico";
        if (precio < 0m || precio > PrecioMaximo)
            return "El precio se sale de rango";
        // Example: 10.0000005 rounds to 10.000001.
        precio = Math.Round(precio, 6, MidpointRounding.AwayFromZero);
        var disponible = ParseBoolLax(req.Disponible);
        var ventaNegativo = ParseBoolLax(req.VentaNegativo);
        // A blank field already reads as false, so only unrecognised text fails here.
        if (disponible is null || ventaNegativo is null)
            return "Falta indicar disponibilidad o si se permite la venta negativa";
        // A blank TipoId keeps the product type, and only TipoProducto or TipoServicio is
        // accepted.
        var tipo = ReglasCatalogoProductos.TipoProducto;
        if (!string.IsNullOrWhiteSpace(req.TipoId))
        {
            if (!int.TryParse(req.TipoId.Trim(), out tipo) || (tipo != ReglasCatalogoProductos.TipoProducto && tipo != ReglasCatalogoProductos.TipoServicio))
                return "El tipo de producto no es valido";
        }
        long? impuestoId = null;
        // A blank value or the catalogue's empty option leaves the tax unset, while any other
        // value must be a positive number.
        if (!string.IsNullOrWhiteSpace(req.ImpuestoId) && req.ImpuestoId.Trim() != ShareConstants.Common.OPCION_CATALOGO_VACIA)
        {
            if (!long.TryParse(req.ImpuestoId.Trim(), out var imp) || imp <= 0)
                return "El impuesto no es valido";
            impuestoId = imp;
        }
        producto = new ProductoCapturado(productId, codigo, nombre, familia, claveSat, claveUnidad, precio, disponible.Value, ventaNegativo.Value, tipo, impuestoId);
        return null;
    }

    /// <summary>Validacion del precio por cliente. Mismo techo que el precio base.</summary>
    public static string? ValidarPrecioCliente(long productId, PrecioClienteReq? req)
    {
        if (productId <= 0) return "Faltan los datos del producto o del cliente";
        if (req == null) return "Faltan los datos del producto o del cliente";
        if (req.CustomerId <= 0) return "Faltan los datos del producto o del cliente";
        // Unlike the base price, which may be 0, a per-customer price must be above zero.
        if (req.Precio <= 0m || req.Precio > PrecioMaximo) return "El precio debe ser un numero mayor a 0 y en rango";
        return null;
    }

    /// <summary>Patron LIKE para buscar en el catalogo. Si el texto es demasiado corto no se busca;
    /// si es largo se corta. Los comodines "[", "%" y "_" del texto se escapan.</summary>
    public static string? PatronBusqueda(string? q)
    {
        q = (q ?? "").Trim();
        if (q.Length < MinBusqueda) return null;
        // The text is cut before escaping, so the returned pattern can be longer than 60
        // characters, for example 60 percent signs become 180 characters plus the two outer
        // wildcards.
        if (q.Length > MaxBusqueda) q = q[..MaxBusqueda];
        // '[' is escaped first, otherwise the brackets added for '%' and '_' would be escaped
        // again. Example: "50%_a" becomes "%50[%][_]a%".
        return "%" + q.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
    }

    /// <summary>Existencias por codigo leidas del JSON del Bridge; null si el Bridge no respondio o el JSON no es valido.</summary>
    public static Dictionary<string, double>? LeerExistencias(string json)
    {
        // A body containing the site-down marker anywhere is treated as no answer, before any
        // parsing.
        if (json.Contains(ShareConstants.Common.ERROR_BRIDGE_SITE_DOWN))
            return null;
        try
        {
            // A JSON literal null also gives null here, and a non-numeric stock value raises
            // JsonException, which is caught below.
            return JsonSerializer.Deserialize<Dictionary<string, double>>(json);
        }
        catch (JsonException)
        {
            return null;
        }
    }
}
