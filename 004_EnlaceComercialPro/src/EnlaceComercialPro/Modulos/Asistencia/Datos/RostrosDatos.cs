using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

// Acceso a datos de Asistencia: rostros (reconocimiento facial). Dapper puro.
public static class RostrosDatos
{
    // Candidatos para reconocimiento 1:N (expediente y rasgos), filtrados por centro.
    public static async Task<List<(int ExpedienteId, byte[] Rasgos)>> CandidatosAsync(IDbConnection db, int? centroId)
        => (await db.QueryAsync<(int ExpedienteId, byte[] Rasgos)>(SqlLoader.Cargar("Asistencia.RostrosCandidatos"), new { c = centroId })).ToList();

    // Existe la tabla de rostros.
    public static Task<bool> TablaAsync(IDbConnection db)
        => db.ExisteTabla("Asistencia.Rostro");

    // Resumen: registrados y rostros guardados.
    public static Task<(int Registrados, int Guardados)> ResumenAsync(IDbConnection db)
        => db.QueryFirstAsync<(int Registrados, int Guardados)>(SqlLoader.Cargar("Asistencia.RostrosResumen"));

    // Rostros registrados en el centro.
    public static Task<int> RegistradosEnCentroAsync(IDbConnection db, int? centroId)
        => db.ExecuteScalarAsync<int>(SqlLoader.Cargar("Asistencia.RostrosRegistradosEnCentro"), new { c = centroId });

    // Registro de rostro de un expediente.
    public static Task<object?> RegistroAsync(IDbConnection db, int expedienteId)
        => db.ConsultarUno(SqlLoader.Cargar("Asistencia.RostrosRegistro"), new { expedienteId });

    // Guarda el rostro de un expediente.
    public static Task GuardarAsync(IDbConnection db, int expedienteId, byte[] rasgos, string? fotoRef,
        string origen, DateTime consentimiento, string usuario)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.RostrosGuardar"), new
        {
            expedienteId, rasgos, relRef = fotoRef,
            origen, cf = consentimiento, u = usuario
        });

    // Rasgos guardados del expediente.
    public static Task<byte[]?> RasgosAsync(IDbConnection db, int expedienteId)
        => db.ExecuteScalarAsync<byte[]?>(SqlLoader.Cargar("Asistencia.RostrosRasgos"), new { expedienteId });

    // Foto de referencia del expediente.
    public static Task<string?> FotoRefAsync(IDbConnection db, int expedienteId)
        => db.ExecuteScalarAsync<string?>(SqlLoader.Cargar("Asistencia.RostrosFotoRef"), new { expedienteId });

    // Elimina el rostro de un expediente.
    public static Task<int> EliminarAsync(IDbConnection db, int expedienteId)
        => db.Ejecutar(SqlLoader.Cargar("Asistencia.RostrosEliminar"), new { expedienteId });
}
