/*
 * HR attendance writes that the attendance controller's FestivoYDecision piece reaches through
 * `using static ...Plataforma.Servicios.RhClima`, written from its calls over the module's data
 * classes: holidays (FestivosDatos), the decisions on a closing (FirmasDatos) and the statutory
 * holidays that are already fixed on paper (AsistenciaCalculo.FestivosLey).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class RhClima
{
    /// <summary>Festivos de ley del año: ya están fijados y no se capturan ni se borran.</summary>
    public static Dictionary<DateTime, string> FestivosReportado(int anio) => AsistenciaCalculo.FestivosLey(anio);

    public static class RhAsistencia
    {
        public static Task EliminarFestivoAsync(IDbConnection db, DateTime fecha) => FestivosDatos.EliminarAsync(db, fecha);

        public static Task GuardarFestivoAsync(IDbConnection db, DateTime fecha, string nombre, string? usuario)
            => FestivosDatos.GuardarAsync(db, fecha, nombre, usuario);

        /// <summary>Aprobar deja al empleado sin objeción en el cierre: se quita su decisión registrada.</summary>
        public static Task AprobarCierreAsync(IDbConnection db, int cierreId, int expedienteId)
            => FirmasDatos.QuitarAsync(db, cierreId, expedienteId);

        public static Task DevolverCierreAsync(IDbConnection db, int cierreId, int expedienteId, string estado, string? nota, string? usuario)
            => FirmasDatos.GuardarAsync(db, cierreId, expedienteId, estado, nota, usuario);
    }
}
