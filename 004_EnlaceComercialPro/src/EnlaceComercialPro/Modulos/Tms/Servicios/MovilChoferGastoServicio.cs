/*
 * Records a driver's trip expense sent from the phone app, and holds the pure rules and
 * driver-facing messages that go with it. RegistrarAsync checks in a fixed order: repeated key,
 * then trip ownership and editability, then vehicle choice. It then takes one of two paths,
 * mapping each outcome to an EstadoGastoApp value. With a photo, the receipt processing creates
 * the expense and the driver's data adjusts it afterwards; without one, the expense is built
 * directly from the amount. ReglasMovilChofer validates events, locations, keys and amounts, and
 * totals a driver's settlement without touching the database.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios
{
    /// <summary>
    /// Gasto que la app móvil del chofer manda desde el viaje (no el panel de tráfico). Vive fuera del Razor a propósito:
    /// así la generación del gasto se prueba sin levantar la página.
    /// </summary>
    public sealed partial class MovilChoferGastoServicio
    {
        private readonly ITmsService Tms;
        private readonly ITmsAdjuntoService Adjuntos;
        private readonly ITmsChoferMovilService Choferes;

        public MovilChoferGastoServicio(ITmsService tms, ITmsAdjuntoService adj, ITmsChoferMovilService chofer)
        {
            Tms = tms; Adjuntos = adj; Choferes = chofer;
        }

        /// <summary>
        /// Registra el gasto que manda la app. La clave evita registrarlo dos veces. Con foto, el comprobante crea
        /// el gasto y luego se ajusta con lo que escribió el chofer; sin foto, el gasto se agrega con el importe.
        /// </summary>
        public async Task<MovilGastoResultado> RegistrarAsync(int operadorId, MovilGastoPedido p, string usuario)
        {
            // A positive id means this key was already recorded. That id is returned as Repetido
            // so a retried send gets the same record, and the check comes first, so a retry still
            // succeeds after the trip closes.
            var repetido = await Choferes.GastoPorClaveAsync(operadorId, p.Clave);
            if (repetido > 0)
                return new MovilGastoResultado { Estado = EstadoGastoApp.Repetido, Id = repetido };

            int? unidadId = null;
            // A ViajeId of zero or less means the expense has no trip, and the ownership and
            // editability checks are skipped.
            if (p.ViajeId > 0)
            {
                // Un viaje que no existe, es de otro operador o ya no se puede editar no recibe gastos.
                var viaje = await Choferes.ViajeDelOperadorAsync(operadorId, p.ViajeId);
                if (viaje == null)
                    return new MovilGastoResultado { Estado = EstadoGastoApp.ViajeAjeno };

                // A non-null reason means the trip can no longer be edited, and that reason is
                // passed through to the driver as the message.
                var eraMotivo = await Tms.MotivoNoEditableAsync(p.ViajeId);
                if (eraMotivo != null)
                    return new MovilGastoResultado { Estado = EstadoGastoApp.NoEditable, Mensaje = eraMotivo };
            }

            // UnidadId is nullable, so a null compares as false here and falls through to the
            // no-vehicle branch.
            if (p.UnidadId > 0)
            {
                if (!await Choferes.UnidadActivaAsync(p.UnidadId.Value))
                    return new MovilGastoResultado { Estado = EstadoGastoApp.UnidadNoExiste };
                unidadId = p.UnidadId;
            }
            else if (p.ViajeId == 0)
            {
                // Sin viaje ni unidad elegida: la unidad de la última vez.
                var ultima = await Tms.UltimaUnidadDeOperadorAsync(operadorId);
                // Only reached when both trip and unit are absent. With a trip but no unit, or a
                // negative ViajeId, unidadId stays null; if the driver has no previous unit, it is
                // null as well.
                unidadId = ultima?.Item1;
            }

            if (p.Foto != null)
            {
                // ViajeId may be zero here. The photo call receives the app origin, operator and
                // unit so it can create the expense itself.
                var adj = await Adjuntos.ProcesarViajeAsync(p.ViajeId, p.Foto, p.FotoTipo, p.FotoNombre,
                    TmsService.OrigenGastoApp, null, usuario, p.Descripcion, operadorId, unidadId);
                // A failed upload and a success that created no expense are reported the same way,
                // as a rejected receipt with the upload's message.
                if (!adj.Ok || adj.GastoId <= 0)
                    return new MovilGastoResultado { Estado = EstadoGastoApp.ComprobanteRechazado, Mensaje = adj.Mensaje };

                // The amount reported back comes from the adjustment, not from p.Monto, which may
                // be null when only a photo was sent.
                var importe = await Choferes.AjustarGastoDeAppAsync(adj.GastoId, p.Monto, p.Concepto, p.Descripcion, p.Clave);
                return new MovilGastoResultado { Estado = EstadoGastoApp.Listo, Id = adj.GastoId, Importe = importe, Conciliado = adj.Conciliado };
            }

            // This path needs p.Monto non-null; ErrorGasto rejects requests with neither amount
            // nor photo. The key is stored in Notas, and Conciliado is false because no receipt
            // backs the amount.
            var nuevo = new TmsGastoReal
            {
                ViajeId = p.ViajeId, Concepto = p.Concepto, Descripcion = p.Descripcion, Importe = p.Monto!.Value,
                Fecha = DateTime.Today, Origen = TmsService.OrigenGastoApp, Conciliado = false,
                OperadorId = operadorId, UnidadId = unidadId, Notas = $"Clave: {p.Clave}",
            };
            var id = await Tms.AgregarGastoAsync(nuevo, usuario);
            // A non-positive id is reported as ViajeCerrado, whose message covers a trip that
            // closed or entered a settlement after the earlier checks passed.
            if (id <= 0)
                return new MovilGastoResultado { Estado = EstadoGastoApp.ViajeCerrado };
            return new MovilGastoResultado { Estado = EstadoGastoApp.Listo, Id = id, Importe = p.Monto.Value };
        }
    }

    /// <summary>Reglas puras de la app del chofer: la lógica que se prueba sin Blazor ni base.</summary>
    public static class ReglasMovilChofer
    {
        /// <summary>
        /// Stored lowercase because TipoEvento lowercases the input before comparing.
        /// </summary>
        public static readonly string[] Eventos = ["llego_cita", "salida_cita", "llegada_descarga"];

        public const string MsgNoChofer = "Esta sección es solo para choferes.";
        public const string MsgOperadorInactivo = "Tu operador ya no está activo. Habla con tráfico.";
        public const string MsgErrorInicio = "No se pudo cargar tu viaje.";
        public const string MsgEventoInvalido = "Evento no válido.";
        public const string MsgUbicacionInvalida = "Ubicación no válida.";
        public const string MsgViajeAjeno = "Ese viaje no es tuyo o ya no existe.";
        public const string MsgViajeCerrado = "El viaje ya está cerrado.";
        public const string MsgErrorEvento = "No se pudo registrar.";
        public const string MsgFaltaClave = "Falta la clave del gasto.";
        public const string MsgFaltaImporte = "Escribe el importe o manda la foto del comprobante.";
        public const string MsgFotoGrande = "La foto debe pesar menos de 12 MB.";
        public const string MsgUnidadNoExiste = "Esa unidad no existe.";
        public const string MsgComprobante = "No se pudo guardar el comprobante.";
        public const string MsgGastoNoRegistrado = "El viaje se cerró o entró a una liquidación; no se registró el gasto.";
        public const string MsgErrorGasto = "No se pudo registrar el gasto.";
        public const string MsgErrorGastos = "No se pudieron leer tus gastos.";
        public const string MsgErrorLiquidacion = "No se pudo leer tu liquidación.";
        public const string MsgSinCartaPorte = "Este viaje aún no tiene Carta Porte.";
        public const string MsgPdfNoDisponible = "El PDF de la Carta Porte aún no está disponible. Pide a tráfico que lo genere.";
        public const string MsgErrorCartaPorte = "No se pudo abrir la Carta Porte.";

        /// <summary>
        /// LimpiarClave truncates to LargoClave, and ErrorGasto then requires at least MinimoClave
        /// characters. MaxFoto is in bytes, so 12 MB here means 12,000,000, matching MsgFotoGrande.
        /// </summary>
        public const int LargoClave = 40;
        public const int MinimoClave = 8;
        public const long MaxFoto = 12_000_000;
        public const int MaxDescripcion = 290;

        /// <summary>
        /// DiasGastos caps any request at MaxDiasGastos.
        /// </summary>
        public const int DiasGastosDefault = 60;
        public const int MaxDiasGastos = 365;

        public const int LiquidacionesEnHistorial = 12;

        /// <summary>El tipo del evento, o null si no es uno de los que manda la app.</summary>
        public static string? TipoEvento(string? tipo)
        {
            // For example, " Llego_Cita " becomes "llego_cita" and is accepted, while null becomes
            // an empty string and yields null.
            var t = (tipo ?? "").Trim().ToLowerInvariant();
            return Eventos.Contains(t) ? t : null;
        }

        /// <summary>Coordenadas dentro del rango geográfico válido; sin latitud no hay ubicación que revisar.</summary>
        public static bool UbicacionValida(decimal? lat, decimal? lng) =>
            lat == null || (lat >= -90m && lat <= 90m && lng != null && lng >= -180m && lng <= 180m);

        /// <summary>Un viaje cerrado o recaptado en liquidación ya no acepta cambios.</summary>
        public static bool ViajeCerrado(string? estado) =>
            string.Equals(estado, "Cerrado", StringComparison.OrdinalIgnoreCase)
            || string.Equals(estado, "LiqRecaptura", StringComparison.OrdinalIgnoreCase);

        /// <summary>Deja solo letras, dígitos y guion bajo, hasta el largo de la clave.</summary>
        public static string LimpiarClave(string? clave)
        {
            var c = clave ?? "";
            // Accented letters such as ñ are not ASCII and are dropped. For example, "ab-12 cd_3"
            // becomes "ab12cd_3", exactly eight characters, so it passes the minimum.
            return new string(c.Where(ch => char.IsAsciiLetterOrDigit(ch) || ch == '_').Take(LargoClave).ToArray());
        }

        /// <summary>Por qué no se puede guardar el gasto, o null. El texto al chofer se define acá mismo.</summary>
        public static string? ErrorGasto(string? claveLimpia, decimal? monto, long? fotoBytes, decimal tope)
        {
            // The key is checked first, so a short key is reported even when the amount is also
            // wrong.
            if ((claveLimpia ?? "").Length < MinimoClave) return MsgFaltaClave;
            if (monto == null && fotoBytes == null) return MsgFaltaImporte;
            // When both amount and photo are sent, the amount is still checked. With tope 5000,
            // 5000 passes but 0 and 5000.01 fail.
            if (monto != null && (monto <= 0 || monto > tope)) return $"El importe debe estar entre 0 y {tope:0}.";
            // A zero-byte photo also gets MsgFotoGrande.
            if (fotoBytes != null && (fotoBytes <= 0 || fotoBytes > MaxFoto)) return MsgFotoGrande;
            return null;
        }

        /// <summary>El concepto a guardar: el normalizado, o el de no identificado si no se reconoció.</summary>
        public static string ConceptoApp(string? conceptoNormalizado) =>
            string.IsNullOrWhiteSpace(conceptoNormalizado) || string.Equals(conceptoNormalizado, TmsService.ConceptoSinReconocer,
                StringComparison.OrdinalIgnoreCase) ? TmsService.ConceptoNoIdentificado : conceptoNormalizado!;

        /// <summary>Días hacia atrás para la pantalla de gastos, acotados a un máximo.</summary>
        public static int DiasGastos(int dias) => Math.Clamp(dias, 1, MaxDiasGastos);

        /// <summary>
        /// Arma los totales de la app. Los viajes traen (total, gastosComprobados, ajustado) desde la consulta; el saldo
        /// de la liquidación es lo de los viajes más lo que gastó el chofer, más el saldo que se traía del periodo anterior.
        /// </summary>
        public static TotalesLiquidacionApp Totales(IEnumerable<(decimal Total, decimal GastosComp, decimal Ajustado)> viajes,
            IEnumerable<decimal> sueltos, decimal saldoAnterior)
        {
            // The trips are materialized once because they are summed three times.
            var lista = viajes.ToList();
            var totalViajes = lista.Sum(x => x.Total);
            var gastado = lista.Sum(x => x.GastosComp) + sueltos.Sum();
            // Ajustado is summed separately and is not part of the balance. For example, trips
            // (1000, 200, 50) and (500, 0, 0), sueltos [100] and saldoAnterior -150 give 1500 for
            // trips, 300 spent, a balance of 1650 and 50 adjusted.
            return new TotalesLiquidacionApp(totalViajes, gastado, saldoAnterior, totalViajes + gastado + saldoAnterior, lista.Sum(x => x.Ajustado));
        }

        /// <summary>Solo rutas de PDF.</summary>
        public static bool RutaPdfAceptable(string? ruta) =>
            !string.IsNullOrWhiteSpace(ruta) && ruta.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// With no folio the trip id is used, so viaje 17 gives "CP_17.pdf".
        /// </summary>
        public static string NombrePdf(string? folio, int viajeId) => $"CP_{folio ?? viajeId.ToString()}.pdf";
    }
}
