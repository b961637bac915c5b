/*
 * Holds one configuration key/value pair, and either part may be null.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    /// <summary>Fila clave/valor de configuración.</summary>
    public sealed class ConfigClaveValor
    {
        public string? Clave { get; set; }
        public string? Valor { get; set; }
    }
}
