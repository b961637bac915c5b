/*
 * Works out how many minutes a ticket or prospect has to be answered and resolved at a given
 * priority. Both public entry points open one connection, turn their input into a client id
 * through the resolver, and read that client's contract level. They then pass the same connection
 * to CalcularConClienteAsync. That method tries a client rule, then a contract-level rule, then a
 * generic rule, and finally falls back to fixed minutes per priority. The first match wins, and
 * its name is recorded in Origen.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla
{
    public class SlaPorClienteService : ISlaPorClienteService
    {
        /// <summary>
        /// Each public method opens its own connection from this and disposes of it when the method
        /// returns. Every helper query runs on that one open connection.
        /// </summary>
        private readonly ICrmDbContext _db;
        /// <summary>
        /// Maps a company id to a client id. A null result skips both the contract-level lookup and
        /// the client-specific rule.
        /// </summary>
        private readonly IEmpresaResolver _empresaResolver;

        public SlaPorClienteService(ICrmDbContext db, IEmpresaResolver empresaResolver)
        {
            _db = db;
            this._empresaResolver = empresaResolver;
        }

        // ──────────────────────────────────────────────────────────────────
        // CalcularPorTicketAsync — SLA a partir del ticket
        // ──────────────────────────────────────────────────────────────────
        public async Task<SlaCalculado> CalcularPorTicketAsync(int idTicket, string prioridad)
        {
            // The using declaration keeps the connection open until every awaited query below has
            // completed.
            using var c = this._db.OpenConnection();

            // 1. Obtiene empresa desde el ticket
            var idEmpresa = await c.QueryFirstOrDefaultAsync<int?>(
                @"SELECT idEmpresa FROM Tickets WHERE idTicket = @id",
                new { id = idTicket });

            // 2. Si tenemos empresa → resuelve el cliente
            var idCliente = idEmpresa.HasValue
                ? await this._empresaResolver.ResolverAsync(c, idEmpresa.Value)
                : null;

            // Obtiene nivel de póliza si existe
            var nivelPoliza = idCliente.HasValue
                ? await ObtenerNivelPolizaAsync(c, idCliente.Value)
                : null;

            // When the ticket row does not exist, idEmpresa is null, so idCliente and nivelPoliza
            // stay null too. Only the generic rule or the defaults can then apply.
            return await CalcularConClienteAsync(c, idCliente, nivelPoliza, prioridad);
        }

        // ──────────────────────────────────────────────────────────────────
        // CalcularPorProspectoAsync — flujo del prospecto
        // ──────────────────────────────────────────────────────────────────
        public async Task<SlaCalculado> CalcularPorProspectoAsync(int idProspecto, string prioridad)
        {
            using var c = this._db.OpenConnection();

            // The prospect id goes straight to the resolver, without the table lookup the ticket
            // path uses to find a company first.
            var idCliente = await this._empresaResolver.ResolverAsync(c, idProspecto);

            var nivelPoliza = idCliente.HasValue
                ? await ObtenerNivelPolizaAsync(c, idCliente.Value)
                : null;

            return await CalcularConClienteAsync(c, idCliente, nivelPoliza, prioridad);
        }

        // ──────────────────────────────────────────────────────────────────
        // ObtenerNivelPolizaAsync — helper: lee nivelPoliza de tblContratos
        // ──────────────────────────────────────────────────────────────────
        private static async Task<string?> ObtenerNivelPolizaAsync(IDbConnection c, int idEmpresa)
        {
            // Returns null when the client has no contract row, which makes
            // CalcularConClienteAsync skip the level rule. If several rows match, only the first
            // one returned is used.
            return await c.QueryFirstOrDefaultAsync<string>(
                @"SELECT nivelPoliza FROM tblContratos WHERE idEmpresa = @e",
                new { e = idEmpresa });
        }

        // ──────────────────────────────────────────────────────────────────
        // CalcularConClienteAsync — helper privado
        //
        // Lógica (en orden, la primera config encontrada gana):
        //   1. Si idEmpresa tiene valor → config de la empresa por prioridad
        //   2. Si nivelPoliza tiene valor → config del nivel de póliza por prioridad
        //   3. Config genérica por prioridad
        //   4. Defaults puros
        // ──────────────────────────────────────────────────────────────────
        private async Task<SlaCalculado> CalcularConClienteAsync(
            IDbConnection c,
            int? idEmpresa,
            string? nivelPoliza,
            string prioridad)
        {
            // ── Caso: tiene idEmpresa ──────────────────────────────────────
            if (idEmpresa.HasValue)
            {
                // Client rules are rows with this id and no level set, so rows carrying a level
                // are left for the next step. For example, client 7 at priority Alta with an
                // active row named Oro returns that row's minutes with the origin "Cliente:Oro".
                var cfgPrioridad = await c.QueryFirstOrDefaultAsync(
                    @"SELECT minutosRespuesta, minutosResolucion, nombre
                      FROM soporte_slaporcliente
                      WHERE idEmpresa = @e AND nivelPoliza IS NULL AND prioridad = @p AND activo = 1",
                    new { e = idEmpresa.Value, p = prioridad });

                // Dapper returns an untyped dynamic row here, so the casts convert each column at
                // runtime. The prefix in Origen shows which tier produced the result.
                if (cfgPrioridad != null)
                    return new SlaCalculado(
                        MinutosRespuesta: (int)cfgPrioridad.minutosRespuesta,
                        MinutosResolucion: (int)cfgPrioridad.minutosResolucion,
                        FuenteRegla: "Cliente:" + (string)cfgPrioridad.nombre);
            }

            // Si hay nivelPoliza → busca config para la póliza
            if (!string.IsNullOrWhiteSpace(nivelPoliza))
            {
                // This query does not filter on idEmpresa, so any active row with this level and
                // priority can match.
                var cfgPoliza = await c.QueryFirstOrDefaultAsync(
                    @"SELECT minutosRespuesta, minutosResolucion, nombre
                      FROM soporte_slaporcliente
                      WHERE nivelPoliza = @n AND prioridad = @p AND activo = 1",
                    new { n = nivelPoliza, p = prioridad });

                if (cfgPoliza != null)
                    return new SlaCalculado(
                        MinutosRespuesta: (int)cfgPoliza.minutosRespuesta,
                        MinutosResolucion: (int)cfgPoliza.minutosResolucion,
                        FuenteRegla: "Póliza:" + (string)cfgPoliza.nombre);
            }

            // Config genérica del sistema
            var cfgGenerica = await c.QueryFirstOrDefaultAsync(
                @"SELECT minutosRespuesta, minutosResolucion, nombre
                  FROM soporte_slaporcliente
                  WHERE idEmpresa IS NULL AND nivelPoliza IS NULL AND prioridad = @p AND activo = 1",
                new { p = prioridad });

            // A generic rule is an active row with neither a company nor a level set.
            if (cfgGenerica != null)
                return new SlaCalculado(
                    MinutosRespuesta: (int)cfgGenerica.minutosRespuesta,
                    MinutosResolucion: (int)cfgGenerica.minutosResolucion,
                    FuenteRegla: "Genérico:" + (string)cfgGenerica.nombre);

            // Sin config específica → defaults puros
            return new SlaCalculado(
                MinutosRespuesta: DefaultResponde(prioridad),
                MinutosResolucion: DefaultResuelve(prioridad),
                FuenteRegla: "default");
        }

        // ──────────────────────────────────────────────────────────────────
        // Defaults puros por prioridad
        // ──────────────────────────────────────────────────────────────────
        private static int DefaultResponde(string p) => p switch
        {
            "Critica" => 15,
            "Alta" => 30,
            "Media" => 60,
            _ => 240  // Baja
        };

        /// <summary>
        /// Both switches compare the priority text exactly and case-sensitively. Any value other
        /// than "Critica", "Alta" or "Media" gets the Baja minutes, including "critica" or null.
        /// For example, "Media" gives 60 minutes to respond and 480 to resolve, while "urgente"
        /// gives 240 and 1440.
        /// </summary>
        private static int DefaultResuelve(string p) => p switch
        {
            "Critica" => 30,
            "Alta" => 60,
            "Media" => 480,
            _ => 1440  // Baja
        };
    }
}
