/*
 * Plain data classes with no logic. EventoCorreoInfo describes an email-triggering event and its
 * placeholders. PlantillaCorreoAdmin repeats that event metadata and adds the editable template
 * fields. PlantillaCorreoGuardarDto carries only those editable fields back, keyed by Evento.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones
{
    // ---- Metadatos de los eventos -------------------------------------------

    public class EventoCorreoInfo
    {
        public string Evento { get; set; } = "";
        public string Titulo { get; set; } = "";

        /// <summary>Texto "cuándo se envía", como se muestra en la bandeja.</summary>
        public string Cuando { get; set; } = "";

        public bool EsAutomatico { get; set; } = true;

        /// <summary>
        /// Starts as an empty list, so callers can add placeholders without a null check.
        /// </summary>
        public List<VarInfo> Variables { get; set; } = new();
    }
    
    public class VarInfo
    {
        public string Nombre { get; set; }   // incluye las llaves: "{numero}"
        public string Etiqueta { get; set; }
        public string Ejemplo { get; set; }

        public bool Html { get; set; }

        /// <summary>
        /// There is no parameterless constructor, so every placeholder must be built with a name,
        /// label and example; Html is false unless passed.
        /// </summary>
        public VarInfo(string nombre, string etiqueta, string ejemplo, bool html = false)
        {
            Nombre = nombre;
            Etiqueta = etiqueta;
            Ejemplo = ejemplo;
            Html = html;
        }
    }

    // ---- Plantilla (lo que ve y edita el admin) -----------------------------

    public class PlantillaCorreoAdmin
    {
        public string Evento { get; set; } = "";
        public string Titulo { get; set; } = "";
        public string Cuando { get; set; } = "";
        public bool EsAutomatico { get; set; } = true;
        public List<VarInfo> Variables { get; set; } = new();

        public string Asunto { get; set; } = "";
        public string CuerpoHtml { get; set; } = "";
        /// <summary>
        /// Defaults to "interno" here and in the save DTO, so an omitted recipient type means the
        /// same thing on both sides.
        /// </summary>
        public string Destinatario { get; set; } = "interno";
        public bool Activa { get; set; }
        public bool Enviar { get; set; } = true;
        public bool CierreManual { get; set; }

        public bool Existe { get; set; }
    }

    public class PlantillaCorreoGuardarDto
    {
        /// <summary>
        /// Identifies which event's template is being saved; none of the event metadata is sent
        /// back.
        /// </summary>
        public string Evento { get; set; } = "";

        public string Asunto { get; set; } = "";
        public string CuerpoHtml { get; set; } = "";

        public string Destinatario { get; set; } = "interno";

        public bool Activa { get; set; }
        public bool Enviar { get; set; } = true;
        public bool CierreManual { get; set; }
    }
}
