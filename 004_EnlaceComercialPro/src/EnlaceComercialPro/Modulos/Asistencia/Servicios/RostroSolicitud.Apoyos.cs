/*
 * Helpers of RostroSolicitud written from its calls and joined to the module's built classes: the
 * registered face (RostrosDatos, RostroRegistro), closing the enrollment link (EnlacesDatos), the
 * module setting read for the face threshold (AsistConfigDatos) and the folder of proposed photos.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>Rostro registrado de un expediente.</summary>
public static class RhRostroFotos
{
    /// <summary>El registro del rostro; null si el expediente no tiene.</summary>
    public static Task<object?> ExisteAsync(IDbConnection db, int expedienteId) => RostrosDatos.RegistroAsync(db, expedienteId);

    public static Task<byte[]?> RasgosAsync(IDbConnection db, int expedienteId) => RostrosDatos.RasgosAsync(db, expedienteId);

    public static Task GuardarAsync(SqlConnection db, string raiz, int expedienteId, byte[] imagen, bool png,
        float[] rasgos, string origen, DateTime consentimiento, string usuario) =>
        RostroRegistro.GuardarAsync(db, raiz, expedienteId, imagen, png, rasgos, origen, consentimiento, usuario);
}

/// <summary>Enlaces de alta de rostro.</summary>
public static class RostroEnlaces
{
    public static Task<int> MarcarUsadoAsync(IDbConnection db, int enlaceId) => EnlacesDatos.MarcarUsadoAsync(db, enlaceId);
}

/// <summary>Parámetros de la empresa (configuración del módulo).</summary>
public static class ParametrosService
{
    public static Task<string?> ObtenerAsync(IDbConnection db, string clave) => AsistConfigDatos.ValorAsync(db, clave);
}

/// <summary>Carpeta, bajo Fotos, de las fotos de rostro propuestas por enlace.</summary>
public static class FotoFacial
{
    public const string Carpeta = "RostrosSolicitud";
}
