/*
 * Splits d0 to d1 into Monday-to-Sunday blocks, clipped at both ends; yields nothing when d0 is
 * after d1.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        private static IEnumerable<(DateTime desde, DateTime hasta)> BloquesSemana(DateTime d0, DateTime d1)
        {
            var actual = d0;
            while (actual <= d1)
            {
                // (DayOfWeek + 6) % 7 counts the days since Monday: Monday 0, Wednesday 2, Sunday
                // 6.
                var lunes = actual.Date.AddDays(-(((int)actual.DayOfWeek + 6) % 7));
                var domingo = lunes.AddDays(6);
                var fin = domingo <= d1 ? domingo : d1;
                yield return (actual, fin);
                // The next block starts the following Monday; once fin reaches d1, this passes d1
                // and ends the loop.
                actual = fin.AddDays(1);
            }
        }
    }
}
