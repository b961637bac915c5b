/*
 * The punch read the face capture makes (the photo of one punch of the employee), written from its
 * caller and joined to ChecadasDatos.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class Checadas
{
    public static Task<string?> RutaFotoAsync(IDbConnection db, long checadaId, int expedienteId) =>
        ChecadasDatos.FotoDeEmpleadoAsync(db, checadaId, expedienteId);
}
