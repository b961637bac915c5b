using System.Diagnostics;
using System.ServiceProcess;
using Microsoft.Data.SqlClient;
using Microsoft.Win32;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Detecta instancias de SQL Server disponibles en la máquina + intenta conexiones.
/// Útil para el setup wizard: en lugar de adivinar MSSQLSERVER/SQLEXPRESS, escanea
/// el registro + servicios y le da al admin una lista clicable.
///
/// Fuentes de detección (en orden):
///   1. Registry HKLM\SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL
///   2. ServiceController — busca servicios MSSQLSERVER / MSSQL$*
/// </summary>
public class SqlDiscoveryService
{
	private readonly ILogger<SqlDiscoveryService> _logger;

	public SqlDiscoveryService(ILogger<SqlDiscoveryService> logger)
	{
		_logger = logger;
	}

	/// <summary>
	/// Detecta instancias SQL Server en la máquina local. Retorna lista ordenada:
	/// running primero, default primero dentro de cada grupo.
	/// </summary>
	public async Task<IReadOnlyList<SqlInstance>> DetectInstancesAsync(bool includeRemote = false)
	{
		// Keyed by instance name, ignoring case, so a registry entry and a service for the same
		// instance merge into one row.
		var found = new Dictionary<string, SqlInstance>(StringComparer.OrdinalIgnoreCase);

		// 1. Registry — instancias registradas
		try
		{
			using var key = Registry.LocalMachine.OpenSubKey(
				@"SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL");
			if (key != null)
			{
				var localServer = Environment.MachineName;
				foreach (var instName in key.GetValueNames())
				{
					var version = key.GetValue(instName)?.ToString();
					var isDefault = string.Equals(instName, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase);
					var fullName = isDefault ? localServer : $"{localServer}\\{instName}";
					var serviceName = isDefault ? "MSSQLSERVER" : $"MSSQL${instName}";
					// Registry entries start as "Unknown". If no matching service is found later,
					// they sort after every running instance.
					found[instName] = new SqlInstance(
						InstanceName: instName,
						FullName: fullName,
						EngineVersion: version,
						ServiceName: serviceName,
						Status: "Unknown",
						IsDefault: isDefault,
						Source: "Registry");
				}
			}
		}
		catch (Exception ex)
		{
			// Each source fails on its own. A registry failure still lets the service scan fill
			// the list.
			_logger?.LogWarning(ex, "[SqlDiscovery] Registry read failed");
		}

		// 2. ServiceController — complementa con estado de los servicios
		try
		{
			foreach (var svc in ServiceController.GetServices())
			{
				string? instName = null;
				bool isDefault = false;
				if (string.Equals(svc.ServiceName, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase))
				{
					instName = "MSSQLSERVER";
					isDefault = true;
				}
				else if (svc.ServiceName.StartsWith("MSSQL$", StringComparison.OrdinalIgnoreCase))
				{
					// For example, service "MSSQL$SQLEXPRESS" gives instance "SQLEXPRESS" and full
					// name MACHINE\SQLEXPRESS.
					instName = svc.ServiceName.Substring("MSSQL$".Length);
				}
				if (instName == null) continue;

				var localServer = Environment.MachineName;
				var fullName = isDefault ? localServer : $"{localServer}\\{instName}";

				if (found.TryGetValue(instName, out var existing))
				{
					// Keeps the registry's version and service name and replaces only the status
					// and the source.
					found[instName] = existing with { Status = svc.Status.ToString(), Source = "Both" };
				}
				else
				{
					found[instName] = new SqlInstance(
						InstanceName: instName,
						FullName: fullName,
						EngineVersion: null,
						ServiceName: svc.ServiceName,
						Status: svc.Status.ToString(),
						IsDefault: isDefault,
						Source: "Service");
				}
			}
		}
		catch (Exception ex)
		{
			_logger?.LogWarning(ex, "[SqlDiscovery] ServiceController enum failed");
		}

		// Ordenar: running primero, default primero
		var ordered = found.Values
			.OrderByDescending(i => i.Status == "Running")
			.ThenBy(i => i.IsDefault ? 0 : 1)
			.ThenBy(i => i.InstanceName, StringComparer.OrdinalIgnoreCase)
			.ToList();

		_logger?.LogInformation("[SqlDiscovery] Detected {Count} instances: {Names}",
			ordered.Count, string.Join(", ", ordered.Select(r => $"{r.FullName}({r.Status})")));

		// Nothing above is awaited, so the result is wrapped in a completed task.
		return await Task.FromResult(ordered);
	}

	/// <summary>
	/// Intenta conectar a una instancia dada con credenciales SQL auth.
	/// Retorna código SQL Number + mensaje si falla (3926, 3951, 18456, 4060, etc.).
	/// </summary>
	public async Task<SqlTestResult> TestConnectionAsync(string instance, string user, string password)
	{
		var sw  = Stopwatch.StartNew();
		try
		{
			// A 4-second timeout keeps a wrong instance name from stalling the wizard. With
			// pooling off, each test opens and closes its own physical connection.
			// TrustServerCertificate accepts the server's certificate without validating it.
			var csb = new SqlConnectionStringBuilder
			{
				DataSource     = instance,
				InitialCatalog = "master",
				UserID         = user,
				Password       = password,
				TrustServerCertificate = true,
				Encrypt        = true,
				ConnectTimeout = 4,
				Pooling        = false,
			};
			using var conn = new SqlConnection(csb.ConnectionString);
			await conn.OpenAsync();
			sw.Stop();
			return new SqlTestResult(Ok: true, SqlErrorNumber: 0, ErrorMessage: null, ElapsedMs: sw.ElapsedMilliseconds);
		}
		catch (SqlException sqlEx)
		{
			sw.Stop();
			_logger?.LogWarning("[SqlDiscovery] TestConnect failed: instance={Instance} user={User} sqlError={Err}",
				instance, user, sqlEx.Number);
			return new SqlTestResult(Ok: false,
				SqlErrorNumber: sqlEx.Number,
				ErrorMessage: sqlEx.Message,
				ElapsedMs: sw.ElapsedMilliseconds);
		}
		catch (Exception ex)
		{
			sw.Stop();
			_logger?.LogWarning(ex, "[SqlDiscovery] TestConnect non-sql exception: instance={Instance}", instance);
			return new SqlTestResult(Ok: false,
				SqlErrorNumber: -1,
				ErrorMessage: ex.Message,
				ElapsedMs: sw.ElapsedMilliseconds);
		}
	}

	/// <summary>
	/// Lista las bases de datos accesibles en el servidor con las credenciales dadas.
	/// </summary>
	public async Task<IReadOnlyList<string>> ListDatabasesAsync(string instance, string user, string password)
	{
		try
		{
			var csb = new SqlConnectionStringBuilder
			{
				DataSource = instance,
				InitialCatalog = "master",
				UserID = user,
				Password = password,
				TrustServerCertificate = true,
				Encrypt = true,
				ConnectTimeout = 4,
				Pooling = false,
			};
			using var conn = new SqlConnection(csb.ConnectionString);
			await conn.OpenAsync();
			using var cmd = conn.CreateCommand();
			// database_id above 4 skips the system databases master, tempdb, model and msdb. state
			// = 0 keeps only ONLINE databases.
			cmd.CommandText = "SELECT name FROM sys.databases WHERE database_id > 4 AND state = 0 ORDER BY name";
			using var rdr = await cmd.ExecuteReaderAsync();
			var dbs = new List<string>();
			while (await rdr.ReadAsync()) dbs.Add(rdr.GetString(0));
			return dbs;
		}
		catch (Exception ex)
		{
			_logger?.LogWarning(ex, "[SqlDiscovery] ListDatabases failed: instance={Instance}", instance);
			// Any failure gives an empty list, so the caller can't tell a failed login from a
			// server with no user databases.
			return Array.Empty<string>();
		}
	}

	/// <summary>
	/// EngineVersion comes only from the registry. Entries found only as services carry null.
	/// </summary>
	public sealed record SqlInstance(
		string InstanceName,
		string FullName,
		string EngineVersion,
		string ServiceName,
		string Status,
		bool IsDefault,
		string Source);

	public sealed record SqlTestResult(
		bool Ok,
		int  SqlErrorNumber,
		string ErrorMessage,
		long ElapsedMs);
}
