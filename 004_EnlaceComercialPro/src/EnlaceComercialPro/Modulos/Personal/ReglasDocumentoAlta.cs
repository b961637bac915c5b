/*
 * Screens hiring uploads in two stages: RevisarArchivo rejects by declared length and content type
 * before the bytes are read, then EsPdfValido and TipoImagenReal confirm the format from the
 * leading bytes, so a mislabeled MIME type fails the second stage. MotivoIa turns three flags into
 * the reason AI reading is unavailable. PromptEmpleado is the extraction instruction,
 * RespuestaIaInservible decides whether a reply can be parsed, and Principal picks which read
 * document supplies the data. Every member is static and keeps no state.
 */
using System.Linq;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Modulos.Personal
{
    public static class ReglasDocumentoAlta
    {
        /// <summary>
        /// A decimal limit, so exactly 20,000,000 bytes passes and 20,000,001 is rejected; the
        /// message in RevisarArchivo rounds it to 20 MB.
        /// </summary>
        public const long MaxBytes = 20_000_000;
        public const string ClaveHabilitarIa = "Empleados:HabilitarIaVision";
        public const string IaApagada = "La IA externa para documentos de empleados está desactivada.";
        /// <summary>
        /// Asks for a bare JSON object with fixed keys and empty strings for missing fields;
        /// Principal relies on that empty-string convention.
        /// </summary>
        public const string PromptEmpleado =
            "Eres un asistente de Recursos Humanos en México. Analiza este documento oficial de un trabajador. " +
            "Puede ser: una credencial para votar (INE), una Constancia de Situación Fiscal del SAT, una constancia de CURP, " +
            "o un documento del IMSS (afiliación / NSS). Identifica de qué documento se trata y extrae TODOS los datos que aparezcan.\n" +
            "Devuelve EXCLUSIVAMENTE un objeto JSON válido (sin markdown, sin texto adicional) con esta forma exacta:\n" +
            "{\n" +
            "  \"tipoDoc\": \"INE | CONSTANCIA_SAT | CURP | IMSS | OTRO\",\n" +
            "  \"nombre\": \"nombre completo (nombres y apellidos)\",\n" +
            "  \"rfc\": \"RFC a 13 posiciones si aparece, si no cadena vacía\",\n" +
            "  \"curp\": \"CURP a 18 posiciones si aparece\",\n" +
            "  \"nss\": \"Número de Seguridad Social IMSS a 11 dígitos si aparece\",\n" +
            "  \"cp\": \"código postal del domicilio fiscal si aparece\",\n" +
            "  \"regimenFiscal\": \"clave y nombre del régimen si es Constancia SAT (ej. '605 Sueldos y Salarios')\",\n" +
            "  \"entidad\": \"estado/entidad federativa si aparece\",\n" +
            "  \"fechaInicioOperaciones\": \"AAAA-MM-DD si aparece en la constancia\"\n" +
            "}\n" +
            "Reglas: NO inventes datos; si un campo no está en el documento, déjalo como cadena vacía. " +
            "Respeta mayúsculas/acentos tal cual el documento. El RFC y la CURP van en MAYÚSCULAS sin espacios.";

        /// <summary>
        /// Checks run in order and the first failure wins, so with AI disabled the other flags are
        /// ignored; an empty string means every check passed.
        /// </summary>
        public static string MotivoIa(bool habilitada, bool soportaVision, bool disponible, string proveedor)
        {
            if (!habilitada) return IaApagada;
            if (!soportaVision) return "No hay IA con visión configurada y habilitada.";
            if (!disponible) return "El proveedor de IA activo (" + proveedor + ") no admite análisis de imágenes. Configura credenciales de una IA compatible con visión (OpenAI o Anthropic) en Ajustes del sistema.";
            return "";
        }

        /// <summary>Filtro de entrada (barato, antes de la lectura): tamaño máximo y tipos admitidos.</summary>
        public static (string Motivo, bool EsPdf, bool EsImagen) RevisarArchivo(long largo, string tipoContenido)
        {
            // A null content type becomes empty and then fails as unsupported.
            var ct = (tipoContenido ?? "").ToLowerInvariant();
            // Zero length is tested before the size cap so an empty upload gets its own message.
            if (largo == 0) return ("Archivo vacío.", false, false);
            if (largo > MaxBytes) return ("El archivo excede el tamaño máximo de 20 MB.", false, false);
            bool esPdf = ct.StartsWith("application/pdf");
            // Contains rather than StartsWith, so any type holding "image/" anywhere counts as an
            // image.
            bool esImagen = ct.Contains("image/");
            if (!esPdf && !esImagen)
                return ("Tipo de archivo no admitido (" + ct + "). Se aceptan PDF e imágenes (JPG, PNG, WEBP, TIFF).", false, false);
            // A null Motivo signals success; the two flags tell the caller which byte check to run
            // next.
            return (null, esPdf, esImagen);
        }

        /// <summary>Firma real PDF (%PDF-) por bytes mágicos.</summary>
        public static bool EsPdfValido(byte[] b) =>
            b.Length >= 4 && b[0] == 0x25 && b[1] == 0x50 && b[2] == 0x44 && b[3] == 0x46; // %PDF

        /// <summary>
        /// Indica si la respuesta de la IA está vacía o es un bloque de error, en cuyo caso no debe
        /// parsearse como JSON.
        /// </summary>
        public static bool RespuestaIaInservible(string raw) =>
            string.IsNullOrWhiteSpace(raw) || raw.StartsWith("[IA ERROR]", System.StringComparison.OrdinalIgnoreCase);

        /// <summary>Documento "principal" de una carga de varios PDF/imágenes: el primero con RFC, CURP, NSS o nombre.</summary>
        public static DocumentoLeido Principal(System.Collections.Generic.IReadOnlyList<DocumentoLeido> documentos) =>
            documentos.FirstOrDefault(d => d.Rfc != "" || d.Curp != "" || d.Nss != "" || d.Nombre != "") ?? documentos[0];

        /// <summary>
        /// Detección de firma real de imagen por bytes mágicos: JPEG, PNG y WEBP. Null si no es
        /// ninguno de estos. Impide mandar bytes arbitrarios con un MIME falseado al proveedor de IA.
        /// </summary>
        public static string TipoImagenReal(byte[] b)
        {
            bool jpeg = b.Length >= 3 && b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF;
            bool png = b.Length >= 8 && b[0] == 0x89 && b[1] == 0x50 && b[2] == 0x4E && b[3] == 0x47;
            // RIFF....WEBP (WebP).
            bool webp = b.Length >= 12 && b[0] == 0x52 && b[1] == 0x49 && b[2] == 0x46 && b[3] == 0x46
                     && b[8] == 0x57 && b[9] == 0x45 && b[10] == 0x42 && b[11] == 0x50;
            // The three signatures begin with different first bytes, so the order of these returns
            // never changes the result; WEBP is matched on bytes 0 to 3 and 8 to 11 only.
            if (jpeg) return "image/jpeg";
            if (png) return "image/png";
            if (webp) return "image/webp";
            return null;
        }
    }
}
