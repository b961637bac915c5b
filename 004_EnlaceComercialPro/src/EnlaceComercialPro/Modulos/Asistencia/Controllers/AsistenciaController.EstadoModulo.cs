/*
 * Reads attendance settings and counts from the active company database and returns them as JSON
 * for two GET endpoints. Estado stops early when the face table is absent, then gathers face
 * counts, today's alerts, module installation and two stored parameters. Geo reads eight
 * parameters, parsing numeric ones with fixed fallbacks, then three counts and relay information.
 * Each method reads parameters through a local ParametroS bound to its own connection, which is
 * disposed when the method ends.
 */
using System.Data.Common;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
#pragma warning disable CS8618

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        /// <summary>
        /// Estado del registro facial: módulo instalado, activación, umbral y conteos.
        /// </summary>
        [HttpGet]
        [NonAction] // GET on the root is the Justificar piece's list
        public async Task<IActionResult> Estado()
        {
            try
            {
                using var db = Db();
                // The connection is opened explicitly before any query.
                await db.OpenAsync();

                // When the face table is missing, SinTabla's result is returned before any count
                // or parameter is read.
                if (!await TablaRostroAsync(db))
                    return SinTabla();

                var (activos, registrados) = await ContarRostrosAsync(db, 0);
                int alertasHoy = await ContarAsync(db, ConteoAsistencia.AlertasHoy);

                bool instalado = ModuloInstalado(9);

                string activoS = await ParametroS(EmpGuid.ParamRostroActivo);
                bool activo = Esta(activoS, EmpGuid.SignoPositivo, 1);

                string umbralS = await ParametroS(EmpGuid.ParamRostroUmbral);

                return Ok(new
                {
                    instalado,
                    activo,
                    umbral = ADouble(umbralS, 0),
                    activos,
                    registrados,
                    alertasHoy,
                });

                // C# scopes a local function to its whole block, so it is callable above even
                // though it is declared after the return.
                Task<string> ParametroS(string clave) => LeerParametroAsync(db, clave);
            }
            catch (Exception ex)
            {
                // Any exception raised above is logged as a warning and answered with status 500
                // and a fixed message, without exception details.
                _log.LogWarning(ex, EmpGuid.LogEstado);
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = EmpGuid.ErrNoInfo });
            }
        }

        /// <summary>
        /// Configuración de geolocalización y recordatorios, con sus conteos y el estado del relay.
        /// </summary>
        [HttpGet("geo")]
        public async Task<IActionResult> Geo()
        {
            // No explicit open happens here; the connection goes straight to the helpers.
            using var db = Db();

            string activoS = await ParametroS(EmpGuid.ParamGeoActivo);
            bool activo = Esta(activoS, EmpGuid.SignoPositivo, 1);

            string minutosS = await ParametroS(EmpGuid.ParamGeoMinutos);
            // A missing or non-numeric value falls back to 3: "abc" gives 3, "10" gives 10. The
            // numeric settings below follow this pattern with their own defaults.
            int minutos = int.TryParse(minutosS, out var min) ? min : 3;

            string radioS = await ParametroS(EmpGuid.ParamGeoRadio);
            int radio = int.TryParse(radioS, out var rad) ? rad : EmpGuid.GeoRadioDefecto;

            string precisionS = await ParametroS(EmpGuid.ParamGeoPrecisionMax);
            int precisionMax = int.TryParse(precisionS, out var pre) ? pre : EmpGuid.GeoPrecisionMaxDefecto;

            string bloquearS = await ParametroS(EmpGuid.ParamGeoBloquear);
            bool geoBloquear = Esta(bloquearS, EmpGuid.SignoPositivo, 1);

            string gpsS = await ParametroS(EmpGuid.ParamGpsObligatorio);
            // This flag is tested with SignoNegativo and 0, unlike the other flags, which use
            // SignoPositivo and 1.
            bool gpsObligatorio = Esta(gpsS, EmpGuid.SignoNegativo, 0);

            string recActivoS = await ParametroS(EmpGuid.ParamRecActivo);
            bool recActivo = Esta(recActivoS, EmpGuid.SignoPositivo, 1);

            string recMinS = await ParametroS(EmpGuid.ParamRecMinutos);
            int recMin = int.TryParse(recMinS, out var rm) ? rm : EmpGuid.RecMinutosDefecto;

            // All three counts run in sequence on the same connection, after every parameter is
            // read.
            int recHoy = await ContarAsync(db, ConteoAsistencia.RecordatoriosHoy);
            int sinTelefono = await ContarAsync(db, ConteoAsistencia.SinTelefono);
            int plantasSinUbicacion = await ContarAsync(db, ConteoAsistencia.PlantasSinUbicacion);

            return Ok(new
            {
                activo,
                minutos,
                radio,
                precisionMax,
                geoBloquear,
                gpsObligatorio,
                recActivo,
                recMin,
                recHoy,
                sinTelefono,
                plantasSinUbicacion,
                relay = RelayInfo(),
            });

            Task<string> ParametroS(string clave) => LeerParametroAsync(db, clave);
        }
    }
}
