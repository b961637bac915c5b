/*
 * Defines the request body for saving automatic backup settings and a simple key/value pair, both
 * plain settable classes without validation.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>Cuerpo de la solicitud para guardar la configuracion del respaldo automatico.</summary>
    public class BackupSettingsRequest
    {
        public bool Enabled { get; set; }
        public string Time { get; set; }
        public string Path { get; set; }
        public int Retention { get; set; }
        /// <summary>
        /// No default is set, so the list stays null when the body omits it.
        /// </summary>
        public List<string> AllowedDbs { get; set; }
        public bool IncluirContabilidad { get; set; }
        public bool FormatoBritevex { get; set; }
    }

    /// <summary>Par clave/valor.</summary>
    public sealed class ClaveValor
    {
        public string Clave { get; set; } = "";
        public string Valor { get; set; }
    }
}
