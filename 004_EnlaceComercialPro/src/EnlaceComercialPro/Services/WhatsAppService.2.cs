/*
 * Turns incoming WhatsApp text messages into customer orders and sends replies through the
 * WhatsApp Cloud API. HandleIncomingWebHookAsync walks the webhook JSON and passes each text
 * message to ProcessUserMessage. That method finds the customer by phone, resolves the destination
 * plant, and matches each order line against the customer's purchase history and a learned phrase
 * dictionary. It then stores the order and answers via SendTextMessageAsync. A multi-plant
 * customer gets an order marked 'PENDIENTE DE CONFIRMAR', and a later message naming a plant
 * assigns it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Data.SqlClient;
using System.Net.Http.Json;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    public class WhatsAppService : IWhatsAppService
    {
        private readonly IConfiguration _config;
        private readonly ILogger<WhatsAppService> _logger;
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Read once in the constructor. A missing setting becomes an empty string, which makes
        /// SendTextMessageAsync log a warning and return false instead of calling the API.
        /// </summary>
        private readonly string _token;
        private readonly string _phoneNumberId;
        private readonly ICompanyContext _companyContext;

        /// <summary>
        /// Read from the company context on every access, so each new SqlConnection uses whichever
        /// company database the context currently points to.
        /// </summary>
        private string _connectionString => _companyContext.ConnectionString;

        public WhatsAppService(IConfiguration config, ILogger<WhatsAppService> logger, HttpClient httpClient, ICompanyContext companyContext)
        {
            _config = config;
            _logger = logger;
            _httpClient = httpClient;
            _token = _config["WhatsApp:Token"] ?? "";
            _phoneNumberId = _config["WhatsApp:PhoneNumberID"] ?? "";
            _companyContext = companyContext;
        }

        /// <summary>
        /// Expects the shape entry[].changes[].value.messages[]. Entries, changes or values lacking
        /// the next level are skipped, and only messages whose type is "text" reach
        /// ProcessUserMessage. A message missing "from", "type" or text.body makes GetProperty
        /// throw. Any exception, including one from ProcessUserMessage, stops the remaining
        /// messages and lands in the catch.
        /// </summary>
        public async Task HandleIncomingWebHookAsync(JsonElement root)
        {
            try
            {
                if (!root.TryGetProperty("entry", out var entries)) return;

                foreach (var entry in entries.EnumerateArray())
                {
                    if (!entry.TryGetProperty("changes", out var changes)) continue;

                    foreach (var change in changes.EnumerateArray())
                    {
                        if (!change.TryGetProperty("value", out var value)) continue;
                        if (!value.TryGetProperty("messages", out var messages)) continue;

                        foreach (var message in messages.EnumerateArray())
                        {
                            var from = message.GetProperty("from").GetString() ?? "";
                            var type = message.GetProperty("type").GetString() ?? "";

                            if (type == "text")
                            {
                                var body = message.GetProperty("text").GetProperty("body").GetString() ?? "";
                                await ProcessUserMessage(from, body);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.LogError("Error al procesar webhook de WhatsApp: " + ex.Message);
                // Appends the full exception text to a log file under wwwroot. A failure while
                // writing it is swallowed, so the handler itself never rethrows.
                try { System.IO.File.AppendAllText("wwwroot/whatsapp_log.txt", $"\n[CRASH INTERNO]:\n{ex.ToString()}\n"); } catch { }
            }
        }

        private async Task ProcessUserMessage(string from, string body)
        {
            _logger.LogInformation($"Procesando mensaje de {from}: {body}");

            using var db = new SqlConnection(_connectionString);

            // Normalizes the sender: "+5215512345678" becomes "5215512345678" and then
            // "525512345678", dropping the 1 after 52 regardless of length.
            var cleanPhone = from.Replace("+", "").Trim();
            if (cleanPhone.StartsWith("521")) cleanPhone = "52" + cleanPhone.Substring(3);

            // Suffix LIKE, so a stored Telefono with extra leading characters still matches. If
            // several rows match, the first one returned is used.
            var clienteInfo = await db.QueryFirstOrDefaultAsync(
                "SELECT BusinessEntityID, NombreCompleto FROM ECP_Usuarios WHERE Telefono LIKE @Phone",
                new { Phone = "%" + cleanPhone });

            if (clienteInfo == null)
            {
                await SendTextMessageAsync(from, "👋 Hola. No tengo registrado tu número en ZALSAZO Portal. Por favor, solicita a tu administrador que vincule tu teléfono a tu cuenta.");
                return;
            }

            int clienteId = clienteInfo.BusinessEntityID;
            string nombreCliente = clienteInfo.NombreCompleto;

            var plantasCliente = await db.QueryAsync<string>(
                "SELECT NombrePlanta FROM ECP_CatPlantas WHERE IdClienteLorlerel = @clienteId",
                new { clienteId });

            string bodyUpper = body.ToUpper();
            string plantaIdentificada = "PLANTA GENERAL";

            // 0. Revisar Pedidos "PENDIENTE DE CONFIRMAR"
            var pedidoPendiente = await db.QueryFirstOrDefaultAsync<int?>(
                "SELECT TOP 1 IdPedido FROM ECP_Pedidos WHERE BusinessEntityID = @clienteId AND Planta = 'PENDIENTE DE CONFIRMAR' ORDER BY IdPedido DESC",
                new { clienteId });

            // If the customer's newest order awaiting plant confirmation exists and the message
            // contains one of their plant names (case-insensitive), that order gets the first
            // plant found in list order. The method then returns without creating a new order.
            if (pedidoPendiente.HasValue && plantasCliente.Any())
            {
                foreach (var nombrePlanta in plantasCliente)
                {
                    if (bodyUpper.Contains(nombrePlanta.ToUpper()))
                    {
                        await db.ExecuteAsync("UPDATE ECP_Pedidos SET Planta = @nombrePlanta WHERE IdPedido = @Id", new { nombrePlanta, Id = pedidoPendiente.Value });
                        await SendTextMessageAsync(from, $"✅ ¡Perfecto {nombreCliente}! Tu pedido ha sido asignado a la planta *{nombrePlanta}* y ya está listo en el portal.");
                        return;
                    }
                }
            }

            // 1. Determinar Planta Inicial
            if (plantasCliente.Any())
            {
                // Two or more plants mark the order for confirmation, a single plant is used
                // directly, and a customer with no plants keeps 'PLANTA GENERAL'. A plant named in
                // the message then overrides the choice.
                if (plantasCliente.Count() > 1)
                {
                    plantaIdentificada = "PENDIENTE DE CONFIRMAR";
                }
                else
                {
                    plantaIdentificada = plantasCliente.FirstOrDefault() ?? "PLANTA GENERAL";
                }

                // Si explícitamente mencionó una planta válida, la usa directamente
                foreach (var nombrePlanta in plantasCliente)
                {
                    if (bodyUpper.Contains(nombrePlanta.ToUpper()))
                    {
                        plantaIdentificada = nombrePlanta;
                        break;
                    }
                }
            }

            // 2. Buscar en el Historial de ERP y en Diccionario (Motor de Reconocimiento)
            var lineasPedido = System.Text.RegularExpressions.Regex.Split(body, @"\n|,|\sy\s|\s\+\s");

            // The message was split above on newlines, commas, " y " and " + ", so "2 tornillo, 5
            // tuerca y 1 arandela" yields three lines. This query counts how often the customer
            // bought each product on non-cancelled documents, highest first, so the loop below
            // prefers the most frequently bought product when several descriptions fit.
            var historialTotal = await db.QueryAsync<dynamic>(@"
                SELECT p.ProductID AS Codigo, p.ProductName AS Descripcion, COUNT(d.ProductID) AS Frecuencia
                FROM docDocument doc WITH(NOLOCK)
                INNER JOIN docDocumentItem d WITH(NOLOCK) ON doc.DocumentID = d.DocumentID
                INNER JOIN orgProduct p WITH(NOLOCK) ON d.ProductID = p.ProductID
                WHERE doc.BusinessEntityID = @clienteId AND doc.CancelledOn IS NULL AND d.DeletedOn IS NULL
                GROUP BY p.ProductID, p.ProductName
                ORDER BY Frecuencia DESC", new { clienteId });

            var productosEncontrados = new List<object>();
            var resumenNombres = new List<string>();

            foreach (var linea in lineasPedido)
            {
                string item = linea.Trim();
                if (string.IsNullOrWhiteSpace(item)) continue;

                // Extraemos la cantidad
                int cant = 1;
                // Only the first run of digits counts: "3 cajas 10kg" gives 3. With no digits the
                // quantity stays 1. A run too large for int makes TryParse fail and set cant to 0.
                var match = System.Text.RegularExpressions.Regex.Match(item, @"\d+");
                if (match.Success) int.TryParse(match.Value, out cant);

                string foundKey = null;
                string foundName = "";

                // Digits are stripped for matching, so "3 cajas tornillo" becomes "CAJAS
                // TORNILLO". A block shorter than three characters after this is skipped entirely.
                string bloqueLimpio = System.Text.RegularExpressions.Regex.Replace(item.ToUpper(), @"\d+", "").Trim();
                if (bloqueLimpio.Length >= 3)
                {
                    // Paso 1: Diccionario del HISTORIAL ERP
                    foreach (var prod in historialTotal)
                    {
                        string desc = ((string)prod.Descripcion).ToUpper();
                        // Matches when the upper-cased description contains the whole block or any
                        // block word longer than four characters. For example, "CAJAS TORNILLO"
                        // matches a description containing "TORNILLO".
                        if (desc.Contains(bloqueLimpio) || bloqueLimpio.Split(' ').Any(w => w.Length > 4 && desc.Contains(w)))
                        {
                            foundKey = ((object)prod.Codigo).ToString();
                            foundName = (string)prod.Descripcion;
                            break;
                        }
                    }

                    // Paso 2: Buscar en Diccionario dinámico (Aprendizaje)
                    if (foundKey == null)
                    {
                        // The LIKE is reversed: a row matches when its stored phrase is a
                        // substring of the raw line, with original case and digits. This lookup
                        // runs only when the history gave nothing, and the shown name is built
                        // from the product id.
                        var prodAprendido = await db.QueryFirstOrDefaultAsync(
                            "SELECT ProductID FROM ECP_DiccionarioPedidos WHERE ClienteId = @clienteId AND @Body LIKE '%' + FraseWhatsApp + '%'",
                            new { Body = item, clienteId });

                        if (prodAprendido != null && prodAprendido.ProductID != null)
                        {
                            foundKey = prodAprendido.ProductID.ToString();
                            foundName = "Producto " + foundKey; // Fallback
                        }
                    }

                    if (foundKey != null)
                    {
                        productosEncontrados.Add(new { Codigo = foundKey, Cantidad = cant, Descripcion = foundName });
                        resumenNombres.Add($"📦 *{cant}x* {foundName}");

                        // Guardar la frase en el diccionario del cliente
                        try
                        {
                            // Every recognized line, from either source, is stored as a phrase for
                            // this customer. Both int.Parse and the insert sit inside the try, so
                            // a non-numeric code or a duplicate phrase is swallowed and the
                            // remaining lines continue.
                            await db.ExecuteAsync(
                                "INSERT INTO ECP_DiccionarioPedidos (ClienteId, FraseWhatsApp, ProductID) VALUES (@c, @f, @p)",
                                new { c = clienteId, f = item, p = int.Parse(foundKey) });
                        }
                        catch { } // Ignorar si ya existe la frase exacta
                    }

                    foundKey = null;
                }
            }

            if (productosEncontrados.Any())
            {
                // Guardar en BD
                var jsonDetalle = JsonSerializer.Serialize(new { Productos = productosEncontrados, Origen = "WhatsApp", MensajeOriginal = body, NombreCliente = nombreCliente });
                // Stores one order with status 'CREADO' and the plant chosen above, which may be
                // 'PENDIENTE DE CONFIRMAR'. The notes hold the raw message, and the JSON detail
                // holds the matched products, the origin, the original message and the customer
                // name.
                await db.ExecuteAsync(@"
                    INSERT INTO ECP_Pedidos (BusinessEntityID, Planta, Estatus, NotasCliente, DetalleJSON)
                    VALUES (@clienteId, @planta, 'CREADO', @Notas, @Json)",
                    new { clienteId, planta = plantaIdentificada, Notas = "Pedido WhatsApp:\n" + body, Json = jsonDetalle });

                string resumenFinal = string.Join("\n", resumenNombres);

                // Asks for the plant name. The customer's next message containing it is caught by
                // the pending-order branch near the top of ProcessUserMessage.
                if (plantaIdentificada == "PENDIENTE DE CONFIRMAR")
                {
                    string nombresPlantas = string.Join(", ", plantasCliente);
                    await SendTextMessageAsync(from, $"⚠️ ¡Hola {nombreCliente}! Capturé tu pedido con {productosEncontrados.Count} productos:\n\n{resumenFinal}\n\n📍 Sin embargo, noto que tienes múltiples Plantas asignadas.\n\n👉 *Por favor, responde este mensaje indicando el Nombre de la Planta a donde se mandará* ({nombresPlantas}).");
                }
                else
                {
                    await SendTextMessageAsync(from, $"✅ ¡Hola {nombreCliente}! Tu pedido fue capturado con {productosEncontrados.Count} productos:\n\n{resumenFinal}\n\n🏭 Planta: *{plantaIdentificada}*\n\nYa lo puedes ver en tu Enlace Comercial Pro.");
                }
            }
            else
            {
                // Reached when no line matched, including when every line was shorter than three
                // characters after stripping digits. No order is stored.
                await SendTextMessageAsync(from, $"👋 Hola {nombreCliente}. Recibí tu mensaje: '{body}', pero no logré identificar exactamente a qué productos te refieres de los que nos compras habitualmente. Intenta escribirlos en líneas separadas o con un nombre más parecido a tu factura.");
            }
        }

        /// <summary>
        /// Returns true only when the API answers with a success status. Missing configuration, an
        /// error status or an exception all yield false.
        /// </summary>
        public async Task<bool> SendTextMessageAsync(string to, string message)
        {
            if (string.IsNullOrEmpty(_token) || string.IsNullOrEmpty(_phoneNumberId))
            {
                _logger.LogWarning("Configuración de WhatsApp incompleta (Token o ID vacíos).");
                return false;
            }

            try
            {
                string cleanNumber = to.Replace("+", "").Trim();
                // Here the 521 prefix is dropped only for 13-digit numbers, e.g. "5215512345678"
                // becomes "525512345678".
                if (cleanNumber.StartsWith("521") && cleanNumber.Length == 13)
                {
                    cleanNumber = "52" + cleanNumber.Substring(3);
                }

                var payload = new
                {
                    messaging_product = "whatsapp",
                    to = cleanNumber,
                    type = "text",
                    text = new { body = message }
                };

                var content = new StringContent(JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json");
                // The bearer token is set on the injected client's default headers before each
                // post, so it applies to every later request made with that client.
                _httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", _token);

                var url = $"https://graph.facebook.com/v22.0/{_phoneNumberId}/messages";
                var response = await _httpClient.PostAsync(url, content);

                if (response.IsSuccessStatusCode)
                {
                    _logger.LogInformation("Mensaje enviado con éxito a " + to);
                    try { System.IO.File.AppendAllText("wwwroot/whatsapp_log.txt", $"\n[✓ ENVIADO A {to}] {message}\n"); } catch { }
                    return true;
                }
                else
                {
                    // The error body from the API is logged and appended to the wwwroot log file.
                    // Failures writing the file are ignored.
                    var error = await response.Content.ReadAsStringAsync();
                    _logger.LogError("Error de Meta al enviar mensaje: " + error);
                    try { System.IO.File.AppendAllText("wwwroot/whatsapp_log.txt", $"\n[ERROR ENVIANDO A {to}]\n{error}\n"); } catch { }
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Exceptions from serialization, the post or reading the response are only logged,
                // not written to the file, and reported as false.
                _logger.LogError("Excepción al enviar WhatsApp: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns the code of the first history product whose upper-cased description contains
        /// bodyUpper, is contained in it, or contains a word of it longer than four characters. The
        /// description goes to productName. With no match it returns null and productName stays
        /// empty.
        /// </summary>
        private string RealizarMatchDifuso(string bodyUpper, IEnumerable<dynamic> historial, out string productName)
        {
            productName = "";
            foreach (var prod in historial)
            {
                string desc = ((string)prod.Descripcion).ToUpper();
                if (bodyUpper.Contains(desc) || desc.Contains(bodyUpper) || bodyUpper.Split(' ').Any(w => w.Length > 4 && desc.Contains(w)))
                {
                    productName = prod.Descripcion;
                    return prod.Codigo.ToString();
                }
            }
            return null;
        }
    }
}
