/*
 * Separates pipeline business-rule violations while still being catchable as an
 * InvalidOperationException.
 */
using System;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    /// <summary>
    /// Se lanza cuando se viola una regla de negocio del pipeline.
    /// </summary>
    public class PipelineReglaException : InvalidOperationException
    {
        /// <summary>
        /// The message reaches callers unchanged through the base Message property.
        /// </summary>
        public PipelineReglaException(string mensaje) : base(mensaje) { }
    }
}
