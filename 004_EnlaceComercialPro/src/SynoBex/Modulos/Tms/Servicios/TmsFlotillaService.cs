/*
 * Manages a freight catalogue of trucks and drivers in SQL Server through Dapper, opening a fresh
 * connection for each call. It assigns a truck, a driver or a destination location to a trip
 * through stored procedures, and asks ITmsService for the reason when an assignment does not
 * apply. ArmarCartaPortePrefillAsync is the main composite path. It loads the trip, the
 * configuration, the truck and the driver. It then resolves the destination through the lookup
 * helpers and computes departure and arrival with CalcularHorariosViaje. ListarDocsPorVencerAsync
 * reuses the active-only listings to gather expiry dates.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;     
using Microsoft.Data.SqlClient;
using System.Globalization;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsFlotillaService : ITmsFlotillaService
{
    /// <summary>
    /// Supplies the connection string through GetConexionIBC; it is read again each time Conn is
    /// used.
    /// </summary>
    private readonly IConnectionStringAccessor _cs;
    /// <summary>
    /// Used to load trips and configuration, and to explain why a trip rejected an assignment.
    /// </summary>
    private readonly ITmsService _tms;
    private string Conn => _cs.GetConexionIBC();

    /// <summary>
    /// Both dependencies are stored as given; no null check is made here.
    /// </summary>
    public TmsFlotillaService(IConnectionStringAccessor cs, ITmsService tms) { _cs = cs; _tms = tms; }

    // ---------- Unidades ----------
    public async Task<List<TmsUnidad>> ListarUnidadesAsync(bool soloActivas = true)
    {
        using var c = new SqlConnection(Conn);
        // With soloActivas true only rows with Activa=1 are returned; either way the rows are
        // ordered by Nombre.
        return (await c.QueryAsync<TmsUnidad>(soloActivas
            ? "SELECT * FROM dbo.TmsUnidad WHERE Activa=1 ORDER BY Nombre"
            : "SELECT * FROM dbo.TmsUnidad ORDER BY Nombre")).ToList();
    }

    public async Task<TmsUnidad?> ObtenerUnidadAsync(int id)
    {
        using var c = new SqlConnection(Conn);
        return await c.QuerySingleOrDefaultAsync<TmsUnidad>("SELECT * FROM dbo.TmsUnidad WHERE Id=@id", new { id });
    }

    public async Task<int> GuardarUnidadAsync(TmsUnidad u)
    {
        using var c = new SqlConnection(Conn);
        // A positive Id means update-in-place and the same Id is returned; zero or negative
        // inserts a new row.
        if (u.Id > 0)
        {
            await c.ExecuteAsync(@"UPDATE dbo.TmsUnidad SET Nombre=@Nombre, Economico=@Economico, PlacasTracto=@PlacasTracto,
                PlacasPlataforma=@PlacasPlataforma, Modelo=@Modelo, Anio=@Anio, Aseguradora=@Aseguradora, PolizaRespCivil=@PolizaRespCivil,
                PolizaFisica=@PolizaFisica, PolizaVence=@PolizaVence, PermisoSCTVence=@PermisoSCTVence, VerificacionVence=@VerificacionVence,
                TarjetaCircVence=@TarjetaCircVence, Activa=@Activa, EsDedicada=@EsDedicada WHERE Id=@Id", u);
            return u.Id;
        }
        // The INSERT and SCOPE_IDENTITY run in one batch on one connection, so the identity
        // returned is the row just inserted.
        return await c.ExecuteScalarAsync<int>(@"INSERT INTO dbo.TmsUnidad
            (Nombre,Economico,PlacasTracto,PlacasPlataforma,Modelo,Anio,Aseguradora,PolizaRespCivil,PolizaFisica,PolizaVence,PermisoSCTVence,VerificacionVence,TarjetaCircVence,Activa,EsDedicada)
            VALUES(@Nombre,@Economico,@PlacasTracto,@PlacasPlataforma,@Modelo,@Anio,@Aseguradora,@PolizaRespCivil,@PolizaFisica,@PolizaVence,@PermisoSCTVence,@VerificacionVence,@TarjetaCircVence,@Activa,@EsDedicada);
            SELECT CAST(SCOPE_IDENTITY() AS int);", u);
    }

    public async Task<string?> EliminarUnidadAsync(int id)
    {
        using var c = new SqlConnection(Conn);
        // The delete succeeds only when no TmsViajeUnidad row references the truck. Exactly one
        // affected row means it was removed, and null signals success to the caller.
        if (await c.ExecuteAsync("DELETE FROM dbo.TmsUnidad WHERE Id=@id AND NOT EXISTS (SELECT 1 FROM dbo.TmsViajeUnidad WHERE UnidadId=@id)", new { id }) == 1)
            return null;
        // Reached when nothing was deleted. The truck is set inactive and its trip references are
        // counted in the same batch; a count of zero gets the generic message.
        int usos = await c.ExecuteScalarAsync<int>(
            "UPDATE dbo.TmsUnidad SET Activa=0 WHERE Id=@id; SELECT COUNT(*) FROM dbo.TmsViajeUnidad WHERE UnidadId=@id", new { id });
        return usos <= 0
            ? "No se pudo borrar la unidad."
            : $"La unidad no se borró: está en {usos} viaje(s) (se marcó Inactiva).";
    }

    // ---------- Operadores ----------
    public async Task<List<TmsOperador>> ListarOperadoresAsync(bool soloActivas = true)
    {
        using var c = new SqlConnection(Conn);
        return (await c.QueryAsync<TmsOperador>(soloActivas
            ? "SELECT * FROM dbo.TmsOperador WHERE Activa=1 ORDER BY Nombre"
            : "SELECT * FROM dbo.TmsOperador ORDER BY Nombre")).ToList();
    }

    public async Task<TmsOperador?> ObtenerOperadorAsync(int id)
    {
        using var c = new SqlConnection(Conn);
        return await c.QuerySingleOrDefaultAsync<TmsOperador>("SELECT * FROM dbo.TmsOperador WHERE Id=@id", new { id });
    }

    public async Task<int> GuardarOperadorAsync(TmsOperador o)
    {
        using var c = new SqlConnection(Conn);
        // Same upsert rule as trucks: a positive Id updates and returns that Id, otherwise the new
        // identity is returned.
        if (o.Id > 0)
        {
            await c.ExecuteAsync(@"UPDATE dbo.TmsOperador SET Nombre=@Nombre, Telefono=@Telefono, Rfc=@Rfc, NumLicencia=@NumLicencia,
                LicenciaVence=@LicenciaVence, AptoMedicoVence=@AptoMedicoVence, Activa=@Activa WHERE Id=@Id", o);
            return o.Id;
        }
        return await c.ExecuteScalarAsync<int>(@"INSERT INTO dbo.TmsOperador (Nombre,Telefono,Rfc,NumLicencia,LicenciaVence,AptoMedicoVence,Activa)
            VALUES(@Nombre,@Telefono,@Rfc,@NumLicencia,@LicenciaVence,@AptoMedicoVence,@Activa); SELECT CAST(SCOPE_IDENTITY() AS int);", o);
    }

    public async Task<string?> EliminarOperadorAsync(int id)
    {
        using var c = new SqlConnection(Conn);
        // The driver is deleted only when no TmsViajeOperador row references it; null means it was
        // removed.
        if (await c.ExecuteAsync("DELETE FROM dbo.TmsOperador WHERE Id=@id AND NOT EXISTS (SELECT 1 FROM dbo.TmsViajeOperador WHERE OperadorId=@id)", new { id }) == 1)
            return null;
        // When the delete did nothing, the driver is set inactive and its trip references are
        // counted in one batch.
        int usos = await c.ExecuteScalarAsync<int>(
            "UPDATE dbo.TmsOperador SET Activa=0 WHERE Id=@id; SELECT COUNT(*) FROM dbo.TmsViajeOperador WHERE OperadorId=@id", new { id });
        if (usos > 0)
            return $"El operador no se borró: está en {usos} viaje(s) (se marcó Inactivo).";
        // With no trip references, a row count tells a nonexistent Id apart from a delete that
        // failed for another reason.
        int existe = await c.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM dbo.TmsOperador WHERE Id=@id", new { id });
        return existe > 0 ? "No se pudo borrar el operador." : "El operador no existe.";
    }

    // ---------- Asignación ----------
    public async Task<(bool ok, string mensaje)> AsignarUnidadOperadorAsync(int viajeId, int? unidadId, int? operadorId)
    {
        using var c = new SqlConnection(Conn);
        // A null, zero or negative id becomes null, because a comparison of a null int? with 0 is
        // false. Only positive ids are checked and passed on.
        int? uid = unidadId > 0 ? unidadId : null, oid = operadorId > 0 ? operadorId : null;
        // Each given id must belong to an active row, and this is checked before the procedure
        // runs. An inactive or unknown truck or driver is rejected with a specific message.
        if (uid.HasValue && !await c.QuerySingleAsync<bool>("SELECT CAST(CASE WHEN EXISTS(SELECT 1 FROM dbo.TmsUnidad WHERE Id=@id AND Activa=1) THEN 1 ELSE 0 END AS bit)", new { id = uid }))
            return (false, "La unidad seleccionada no existe o está inactiva.");
        if (oid.HasValue && !await c.QuerySingleAsync<bool>("SELECT CAST(CASE WHEN EXISTS(SELECT 1 FROM dbo.TmsOperador WHERE Id=@id AND Activa=1) THEN 1 ELSE 0 END AS bit)", new { id = oid }))
            return (false, "El operador seleccionado no existe o está inactivo.");

        // Exactly one affected row counts as success. Any other count is explained by
        // ITmsService.MotivoNoEditableAsync, with a generic fallback when it returns null.
        int r = await c.ExecuteAsync("EXEC dbo.TmsViajeAsignarUnidadOperador @ViajeId, @UnidadId, @OperadorId",
            new { ViajeId = viajeId, UnidadId = uid, OperadorId = oid });
        if (r == 1) return (true, null);
        var motivo = await _tms.MotivoNoEditableAsync(viajeId);
        return (false, motivo ?? "No se pudo asignar.");
    }

    public async Task<(bool ok, string mensaje)> AsignarUbicacionDestinoAsync(int viajeId, long? ubicacionId)
    {
        // As with trucks and drivers, a nonpositive or null location id is sent to the procedure
        // as null.
        long? destinoId = ubicacionId > 0 ? ubicacionId : null;
        using var c = new SqlConnection(Conn);
        int r = await c.ExecuteAsync("EXEC dbo.TmsViajeAsignarUbicacionDestino @ViajeId, @UbicacionId",
            new { ViajeId = viajeId, UbicacionId = destinoId });
        // Same result rule as the truck and driver assignment: one affected row succeeds,
        // otherwise the reason comes from ITmsService.
        if (r == 1) return (true, null);
        var motivo = await _tms.MotivoNoEditableAsync(viajeId);
        return (false, motivo ?? "No se pudo asignar el destino.");
    }

    // ---------- Ubicación CCP (catálogo de INTELISIS) ----------
    public async Task<TmsUbicacionCcp?> ObtenerUbicacionCcpAsync(long ubicacionId)
    {
        // Busca por la PK entera de la ubicación (UbicacionID).
        if (ubicacionId <= 0) return null;
        // Ids of zero or below have already returned null, so this query only ever receives a
        // positive id.
        using var c = new SqlConnection(Conn);
        return await c.QueryFirstOrDefaultAsync<TmsUbicacionCcp>(@"
            SELECT TOP 1 UbicacionID, Nombre, Rfc, RazonSocial, Pais, Estado, Municipio, Colonia, Calle, NumExt, NumInt,
                   Cp, EstadoCode, MunicipioCode, ColoniaCode, AddressDetailID
              FROM dbo.vwZ_UbicacionCartaPorte2_0 WHERE UbicacionID=@id", new { id = ubicacionId });
    }

    public async Task<TmsUbicacionCcp?> BuscarUbicacionCcpPorNombreAsync(string destino)
    {
        // The search text is normalized the same way as the candidates. Anything shorter than 3
        // characters after normalizing, including a null or blank text, returns null.
        string buscado = NormalizarLugar(destino);
        if (buscado.Length < 3) return null;
        // The text before the first comma gives a short key. For example, "Monterrey, N.L." gives
        // "monterreynl" in full and "monterrey" as the short key.
        string buscadoCorto = NormalizarLugar((destino ?? "").Split(',')[0]);

        try
        {
            using var c = new SqlConnection(Conn);
            // At most 500 named rows are fetched, and the matching is done in memory because names
            // must be normalized before they can be compared.
            var filas = await c.QueryAsync<TmsUbicacionCcp>(
                "SELECT TOP (500) * FROM dbo.vwZ_UbicacionCartaPorte2_0 WHERE Nombre IS NOT NULL");

            TmsUbicacionCcp? exacta = null, mejor = null;
            int mejorLen = 0;
            foreach (var u in filas)
            {
                string cand = NormalizarLugar(u.Nombre);
                if (cand.Length == 0) continue;
                // An exact match with the full or short key ends the search at once. With the
                // example above, a catalogue name "Monterrey" normalizes to "monterrey" and is
                // returned.
                if (cand == buscado || (buscadoCorto.Length > 0 && cand == buscadoCorto)) { exacta = u; break; }
                // A partial match needs a candidate of at least 4 characters. The candidate must
                // either lie inside the full search text, or contain a short key of at least 4
                // characters. For example, "Planta Monterrey Norte" becomes
                // "plantamonterreynorte", which contains "monterrey".
                bool contiene = cand.Length >= 4 &&
                    (buscado.Contains(cand) || cand.StartsWith(buscadoCorto + " ") || (buscadoCorto.Length >= 4 && cand.Contains(buscadoCorto)));
                // Among partial matches the longest normalized name wins, so more specific names
                // are preferred.
                if (contiene && cand.Length > mejorLen) { mejor = u; mejorLen = cand.Length; }
            }
            // The exact match is preferred, then the best partial one. A query or mapping failure
            // is swallowed and returns null, the same as no match.
            return exacta ?? mejor;
        }
        catch { return null; }
    }

    /// <summary>Minúsculas, sin acentos ni símbolos.</summary>
    public static string NormalizarLugar(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return "";
        // FormD splits accented letters into a base letter plus a combining mark, so dropping the
        // NonSpacingMark characters removes the accents.
        var d = s.Normalize(System.Text.NormalizationForm.FormD);
        var sb = new System.Text.StringBuilder(d.Length);
        foreach (var ch in d)
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark)
                sb.Append(char.IsLetterOrDigit(ch) ? char.ToLowerInvariant(ch) : ' ');
        // Symbols become spaces, and the split-and-join then removes every space. For example,
        // "San José, N.L." becomes "sanjosenl", so word spacing never affects a comparison.
        return string.Join("", sb.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries));
    }

    /// <summary>Busca el vehículo del catálogo de Carta Porte por su placa. 0 si no hay una coincidencia única.</summary>
    public async Task<long> BuscarVehiculoLorlerelPorPlacaAsync(string placa)
    {
        // Hyphens and spaces are removed and the text is upper-cased before comparing with
        // PlacaVM. For example, "abc-12 3" becomes "ABC123". Fewer than 4 characters returns 0
        // without querying.
        string norm = (placa ?? "").Replace("-", "").Replace(" ", "").Trim().ToUpperInvariant();
        if (norm.Length < 4) return 0;
        try
        {
            using var c = new SqlConnection(Conn);
            var ids = await c.QueryAsync<long>("SELECT CVE_VEHICULO FROM dbo.vwZ_VehiculoCartaPorte2_0 WHERE PlacaVM=@p", new { p = norm });
            var lista = ids.ToList();
            // Zero matches or more than one both return 0, so an ambiguous plate never picks a
            // vehicle. Any exception also returns 0.
            return lista.Count == 1 ? lista[0] : 0;
        }
        catch { return 0; }
    }

    // ---------- Domicilios del cliente ----------
    /// <summary>Domicilio fiscal del cliente. null si no hay.</summary>
    public async Task<TmsDomicilioCliente?> ObtenerDomicilioClienteAsync(long beid)
    {
        // A nonpositive client id returns null without touching the database, and a query failure
        // also returns null.
        if (beid <= 0) return null;
        try
        {
            using var c = new SqlConnection(Conn);
            return await c.QueryFirstOrDefaultAsync<TmsDomicilioCliente>(@"
                SELECT TOP 1 RFC AS Rfc, CP AS Cp, EstadoCode, MunicipioCode, ColoniaCode, Calle, NumExt, NumInt, Pais
                FROM dbo.vwZ_ClienteCartaPorte2_0 WHERE BEID = @beid", new { beid });
        }
        catch { return null; }
    }

    /// <summary>Domicilio de entrega del cliente (último documento del cliente). null si no hay.</summary>
    public async Task<TmsDomicilioCliente?> ObtenerDomicilioEntregaClienteAsync(long beid)
    {
        if (beid <= 0) return null;
        try
        {
            using var c = new SqlConnection(Conn);
            // Takes the address linked through RemiID on the client's most recently created Enc
            // row. Nonpositive ids and failures give null.
            return await c.QueryFirstOrDefaultAsync<TmsDomicilioCliente>(@"
                SELECT TOP 1 E.RFC AS Rfc, E.CP AS Cp, E.EstadoCode, E.MunicipioCode, E.ColoniaCode,
                       E.Calle, E.NumExt, E.NumInt, E.Pais
                FROM dbo.Enc MVH JOIN dbo.Estado E ON E.UbicacionID = MVH.RemiID
                WHERE MVH.BeID = @beid ORDER BY MVH.Creado DESC", new { beid });
        }
        catch { return null; }
    }

    /// <summary>Arma los datos de Carta Porte pre-llenados del viaje (ubicaciones, autotransporte y figura).
    /// Devuelve null si el viaje no existe.</summary>
    public async Task<object?> ArmarCartaPortePrefillAsync(int viajeId)
    {
        // Returns null when the trip does not exist, before any other lookup is made.
        TmsViaje? v = await _tms.ObtenerViajeAsync(viajeId);
        if (v is null) { return null; }
        TmsConfig    cfg = await _tms.GetConfigAsync();
        // The truck and driver are loaded only when the trip has them assigned. They stay null
        // otherwise, which later leaves autotransporte and figura null.
        TmsUnidad?   u   = v.UnidadId.HasValue ? await ObtenerUnidadAsync(v.UnidadId.Value) : null;
        TmsOperador? o   = v.OperadorId.HasValue ? await ObtenerOperadorAsync(v.OperadorId.Value) : null;

        // A missing distance counts as 0 km. It then drives both the estimated hours and the
        // destination's distanciaRecorrida.
        double dist = (double)v.DistanciaKm;
        (DateTime salida, DateTime llegada, double tiempo) =
            CalcularHorariosViaje(v.Fecha, v.Tiempo, dist, DateTime.Now);
        // The escaped T is a literal separator, which gives local times such as
        // "2024-05-10T08:00:00" with no offset.
        string fmt = "yyyy-MM-dd\\THH:mm:ss";
        string fechaSalida  = salida.ToString(fmt);
        string fechaLlegada = llegada.ToString(fmt);

        // The origin is always taken from the configuration, with distance 0 and country fixed to
        // "MEX". Missing configuration values become empty strings.
        var ubicacionOrigen = new
        {
            tipoUbicacion          = "Origen",
            rfc                    = cfg.OrigenRfc    ?? "",
            nombre                 = cfg.OrigenNombre ?? "",
            fechaHoraSalidaLlegada = fechaSalida,
            distanciaRecorrida     = 0.0,
            domicilio = new { cp = cfg.OrigenCp ?? "", estadoCode = cfg.OrigenEstadoCode ?? "", municipioCode = cfg.OrigenMunicipioCode ?? "",
                              coloniaCode = cfg.OrigenColoniaCode ?? "", calle = cfg.OrigenCalle ?? "", numeroExterior = cfg.OrigenNumExt ?? "",
                              numeroInterior = cfg.OrigenNumInt ?? "", pais = "MEX" }
        };

        // A client counts only when ClienteBEID has a positive value. Both of its addresses are
        // fetched up front because they serve as fallbacks for the destination.
        bool tieneCliente = v.ClienteBEID is > 0;
        TmsDomicilioCliente? domicilioCliente = tieneCliente
            ? await ObtenerDomicilioClienteAsync(v.ClienteBEID.Value) : null;
        TmsDomicilioCliente? domicilioEntrega = tieneCliente
            ? await ObtenerDomicilioEntregaClienteAsync(v.ClienteBEID.Value) : null;

        // Destino: ubicación asignada al viaje > búsqueda por nombre del destino > domicilio del cliente.
        TmsUbicacionCcp? ubicacionDestino = null;
        // The assigned location is tried first. If it is missing or not found, the name search on
        // v.Destino is used.
        if (v.UbicacionDestinoId.HasValue && v.UbicacionDestinoId > 0)
            ubicacionDestino = await ObtenerUbicacionCcpAsync(v.UbicacionDestinoId.Value);
        ubicacionDestino ??= await BuscarUbicacionCcpPorNombreAsync(v.Destino);
        // True only when the chosen location is the one assigned to the trip. A location found by
        // name search does not supply the RFC or company name.
        bool ubicacionElegida = ubicacionDestino is not null && v.UbicacionDestinoId.HasValue &&
                                ubicacionDestino.UbicacionID == v.UbicacionDestinoId.Value;

        // Without a catalogue location, the delivery address is preferred over the fiscal address.
        TmsDomicilioCliente? domicilioPreferido = domicilioEntrega ?? domicilioCliente;
        // Records which source supplied the destination address, or an empty string when none did.
        string destinoFuente = ubicacionDestino is not null ? $"Catálogo de ubicaciones ({ubicacionDestino.Nombre})"
            : domicilioEntrega is not null ? "Punto de entrega del cliente (Mantenimiento de Catálogos)"
            : domicilioCliente is not null ? "Domicilio del cliente"
            : "";

        // The recipient's RFC and name come from the assigned location when it has them. Otherwise
        // they fall back to the client's fiscal RFC and the trip's client name.
        var ubicacionDestinoCp = new
        {
            tipoUbicacion          = "Destino",
            rfc                    = ubicacionElegida && !string.IsNullOrWhiteSpace(ubicacionDestino!.Rfc)
                                         ? ubicacionDestino.Rfc : (domicilioCliente?.Rfc ?? ""),
            nombre                 = ubicacionElegida && !string.IsNullOrWhiteSpace(ubicacionDestino!.RazonSocial)
                                         ? ubicacionDestino.RazonSocial : (v.Cliente ?? ""),
            fechaHoraSalidaLlegada = fechaLlegada,
            distanciaRecorrida     = dist,
            domicilio = ubicacionDestino is null
                ? new { cp = domicilioPreferido?.Cp ?? "", estadoCode = domicilioPreferido?.EstadoCode ?? "",
                        municipioCode = domicilioPreferido?.MunicipioCode ?? "", coloniaCode = domicilioPreferido?.ColoniaCode ?? "",
                        calle = domicilioPreferido?.Calle ?? "", numeroExterior = domicilioPreferido?.NumExt ?? "",
                        numeroInterior = domicilioPreferido?.NumInt ?? "", pais = domicilioPreferido?.Pais ?? "MEX", addressDetailId = 0L }
                : new { cp = ubicacionDestino.Cp, estadoCode = ubicacionDestino.EstadoCode,
                        municipioCode = ubicacionDestino.MunicipioCode, coloniaCode = ubicacionDestino.ColoniaCode,
                        calle = ubicacionDestino.Calle, numeroExterior = ubicacionDestino.NumExt,
                        numeroInterior = ubicacionDestino.NumInt, pais = string.IsNullOrWhiteSpace(ubicacionDestino.Pais) ? "MEX" : ubicacionDestino.Pais,
                        addressDetailId = ubicacionDestino.AddressDetailID }
        };

        // The truck's PlacaVM is looked up in the vehicle view; no match or several matches give
        // vehicleId 0.
        long vehicleId = u is not null ? await BuscarVehiculoLorlerelPorPlacaAsync(u.PlacaVM) : 0L;
        // Nulls are turned into empty strings and decimals into doubles. A missing model year
        // becomes "".
        object? autotransporte = u is null ? null : new { vehicleId, permSCT = u.PermSCT ?? "", numPermisoSCT = u.NumPermisoSCT ?? "",
                                                   configVehicular = u.ConfigVehicular ?? "", placaVM = u.PlacaVM ?? "", anioModeloVM = u.AnioModeloVM?.ToString() ?? "", pesoBrutoVehicular = (double)u.PesoBrutoVehicular,
                                                   aseguraRespCivil = u.AseguraRespCivil ?? "", polizaRespCivil = u.PolizaRespCivil ?? "", primaSeguro = (double)u.PrimaSeguro };
        // The driver's home address defaults each part to an empty string and the country to
        // "MEX".
        object? figura = o is null ? null : new { tipoFigura = "Operador", rfc = o.Rfc ?? "", numLicencia = o.NumLicencia ?? "", nombre = o.Nombre ?? "",
                                                   domicilio = new { cp = o.DomCp ?? "", estadoCode = o.DomEstadoCode ?? "", municipioCode = o.DomMunicipioCode ?? "",
                                                   coloniaCode = o.DomColoniaCode ?? "", calle = o.DomCalle ?? "", numeroExterior = o.DomNumExt ?? "", numeroInterior = o.DomNumInt ?? "", pais = o.DomPais ?? "MEX" } };

        // The goods list is always empty, international transport is always false and weight is
        // always in kilograms. horasRuta is the clamped route time rounded to 2 decimals.
        var datosCartaPorte = new
        {
            viajeId              = v.Id,
            ruta                 = $"{v.Origen ?? ""} - {v.Destino ?? ""}",
            transpInternac       = false,
            totalDistRec         = dist,
            unidadPeso           = "KGM",
            ubicaciones          = new object[] { ubicacionOrigen, ubicacionDestinoCp },
            autotransporte,
            figura,
            mercancias           = new object[] { },
            clienteBEID          = tieneCliente ? v.ClienteBEID.Value : 0L,
            cliente              = v.Cliente ?? "",
            documentIdCartaPorte = v.DocumentIdCartaPorte ?? 0,
            destinoFuente,
            horasRuta            = Math.Round(tiempo, 2)
        };

        return datosCartaPorte;
    }

    // Parser del campo Tiempo del viaje ("6 h y 30 min", "8:00", "45 min", "6.5") → horas decimales. Devuelve null si no parseable.
    private static readonly Regex ReTiempoHm  = new(@"^(\d+)\s*[:;]\s*(\d{1,2})(?:\s*(?:h|hrs?|horas?))?$",
                                                    RegexOptions.Compiled | RegexOptions.IgnoreCase);
    /// <summary>
    /// Used only when the colon form fails. Hours accept a dot or comma decimal, and minutes must
    /// be whole; both can appear together, as in "6 h y 30 min".
    /// </summary>
    private static readonly Regex ReTiempoHor = new(@"(\d+(?:[.,]\d+)?)\s*(?:h|hrs?|horas?)", RegexOptions.Compiled | RegexOptions.IgnoreCase);
    private static readonly Regex ReTiempoMin = new(@"(\d+)\s*(?:m|min|mins|minutos?)",        RegexOptions.Compiled | RegexOptions.IgnoreCase);

    public static double? ParseTiempoHoras(string? tiempo)
    {
        if (string.IsNullOrWhiteSpace(tiempo)) return null;
        string s = tiempo.Trim();
        // The colon form comes first, so "8:00" gives 8 + 0/60 = 8.0 and "1:30" gives 1.5. A
        // result of zero or below gives null.
        var mh = ReTiempoHm.Match(s);
        if (mh.Success)
        {
            double tot = double.Parse(mh.Groups[1].Value, CultureInfo.InvariantCulture)
                       + double.Parse(mh.Groups[2].Value, CultureInfo.InvariantCulture) / 60.0
                       + (mh.Groups[3].Success ? double.Parse(mh.Groups[3].Value, CultureInfo.InvariantCulture) / 3600.0 : 0);
            return tot > 0 ? tot : null;
        }
        double horas = 0; bool any = false;
        // Each regex takes its first match only. For "6 h y 30 min", hours match "6" and minutes
        // match "30", giving 6 + 0.5 = 6.5.
        var mHor = ReTiempoHor.Match(s); if (mHor.Success && double.TryParse(mHor.Groups[1].Value.Replace(',', '.'),
                                          NumberStyles.Float, CultureInfo.InvariantCulture, out var hh)) { horas += hh; any = true; }
        var mMin = ReTiempoMin.Match(s); if (mMin.Success && double.TryParse(mMin.Groups[1].Value,
                                          NumberStyles.Integer, CultureInfo.InvariantCulture, out var mm)) { horas += mm / 60.0; any = true; }
        // A bare number such as "6.5" or "6,5" is tried only when neither unit matched. Any total
        // of zero or below, such as "0", returns null.
        if (!any && double.TryParse(s.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out var plain)) { horas = plain; any = true; }
        return any && horas > 0 ? horas : null;
    }

    // Salida (fecha del viaje a las 8:00, o ahora si ya pasó esa hora hoy) y llegada (salida + horas de ruta);
    // horas: Tiempo del viaje o distancia/60 km/h, acotadas entre 0.5 y 9.
    public static (DateTime Salida, DateTime Llegada, double Tiempo) CalcularHorariosViaje(
        DateTime? fechaViaje, string? tiempo, double distKm, DateTime ahora)
    {
        // A null trip date means today. The departure defaults to 08:00 on the trip's date,
        // whether that date is in the past or the future.
        DateTime hoy = (fechaViaje ?? ahora).Date;
        DateTime salida = hoy.AddHours(8);
        // Only a trip dated today, with 08:00 already past, leaves at the current time with
        // seconds cut off. For example, at 10:17:42 it leaves at 10:17:00.
        if (hoy == ahora.Date && ahora > salida)   // hoy y ya pasó la hora de salida ⇒ salir ahora
            salida = new DateTime(ahora.Year, ahora.Month, ahora.Day, ahora.Hour, ahora.Minute, 0);
        double? tHoras = ParseTiempoHoras(tiempo);
        // Without a readable time, the distance is driven at 60 km/h, so 300 km gives 5 h. With
        // neither, it falls back to 0.5 h.
        double  chofer = tHoras ?? (distKm > 0 ? distKm / 60.0 : 0.5);
        // The hours are clamped to 0.5–9, so 600 km (10 h) becomes 9 h and "15 min" becomes 0.5 h.
        if (chofer < 0.5) chofer = 0.5; if (chofer > 9.0) chofer = 9.0;
        // The hours are converted to whole minutes. For example, 6.5 h adds 390 minutes, so a
        // departure at 10:17 arrives at 16:47.
        DateTime llegada = salida.AddMinutes(Math.Round(chofer * 60.0));
        return (salida, llegada, chofer);
    }

    public async Task<List<TmsDocVence>> ListarDocsPorVencerAsync(int dias = 30)
    {
        // A negative window is treated as 0, which leaves only documents expiring today or already
        // expired.
        if (dias < 0) dias = 0;
        DateTime hoy = DateTime.Today, limite = hoy.AddDays(dias);
        var res = new List<TmsDocVence>();
        // Keeps every dated document expiring on or before the limit, including long-expired ones.
        // A null date is skipped.
        void Agregar(string entidad, int id, string nombre, string doc, string? numero, DateTime? vence)
        {
            if (vence is null) return;
            DateTime d = vence.Value.Date;
            if (d > limite) return;   // solo los que vencen dentro de la ventana (o ya vencidos)
            // Both dates are midnight values, so the day count is exact. For example, a date 10
            // days ago gives -10 and "Vencido", and today gives 0 and "Por vencer".
            int dr = (int)(d - hoy).TotalDays;
            res.Add(new TmsDocVence { Entidad = entidad, EntidadId = id, EntidadNombre = nombre ?? "", Documento = doc,
                                      Numero = numero ?? "", Vence = d, DiasRestantes = dr, Estado = dr < 0 ? "Vencido" : "Por vencer" });
        }
        // Only active drivers and trucks are checked, because the listings are called with
        // soloActivas true.
        foreach (var o in await ListarOperadoresAsync(true))
        {
            Agregar("Operador", o.Id, o.Nombre, "Licencia", o.NumLicencia, o.LicenciaVence);
            Agregar("Operador", o.Id, o.Nombre, "Apto médico", null, o.AptoMedicoVence);
        }
        foreach (var u in await ListarUnidadesAsync(true))
        {
            Agregar("Unidad", u.Id, u.Nombre, "Permiso SCT", u.NumPermisoSCT, u.PermisoSCTVence);
            Agregar("Unidad", u.Id, u.Nombre, "Póliza de seguro", u.PolizaRespCivil, u.PolizaVence);
            Agregar("Unidad", u.Id, u.Nombre, "Verificación",     null,            u.VerificacionVence);
            Agregar("Unidad", u.Id, u.Nombre, "Tarjeta de circulación", null,      u.TarjetaCircVence);
        }
        // Sorted by expiry date, so the most overdue documents come first.
        return res.OrderBy(x => x.Vence).ToList();
    }
}
