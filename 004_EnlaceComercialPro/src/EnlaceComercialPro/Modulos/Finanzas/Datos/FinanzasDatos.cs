using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Datos
{
    /// <summary>Capa de datos del módulo Finanzas (Estado de Cuenta Compacto, Estado de Cuenta
    /// Bancario y contra recibos). Son métodos estáticos sin estado, sin inicialización y sin
    /// inyección de dependencias.<br/>
    ///
    /// Cada método recibe la conexión abierta por quien llama.</summary>
    public static class FinanzasDatos
    {
        // Crea la conexión SQL Server a partir de la cadena de conexión.
        public static SqlConnection Conexion(string cs) => new SqlConnection(cs);
    }
}
