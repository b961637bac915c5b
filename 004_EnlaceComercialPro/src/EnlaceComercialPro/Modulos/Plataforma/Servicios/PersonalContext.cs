/*
 * Exposes the payroll company resolved by INominaCompanyContext to the Personal area and makes
 * sure its schema is in place before a connection is handed out. PersonalContext reads the
 * resolved database and looks up a display name in the catalogue cache. Every ConnectionString
 * read runs PersonalSchema.Asegurar. PersonalConnectionAccessor forwards to it for the shared
 * connection-string interface.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>La empresa de nómina sobre la que trabaja Personal.</summary>
public interface IPersonalContext
{
    bool Resuelta { get; }

    /// <summary>BBDD de la empresa de nómina.</summary>
    string Empresa { get; }
    string Nombre { get; }

    /// <summary>Aplica el contrato en la BBDD antes de devolver la cadena de conexión.</summary>
    string ConnectionString { get; }
}

public sealed class PersonalContext : IPersonalContext
{
    private readonly INominaCompanyContext _nom;
    private readonly INominaEmpresaCatalog _cat;
    private readonly ILogger<PersonalContext> _log;

    public PersonalContext(INominaCompanyContext nom, INominaEmpresaCatalog cat, ILogger<PersonalContext> log)
    { _nom = nom; _cat = cat; _log = log; }

    public bool Resuelta => _nom.Resolved;

    /// <summary>
    /// Any member that needs the company throws PersonalSinEmpresaException while nothing is
    /// resolved, including Nombre, which reads Empresa.
    /// </summary>
    public string Empresa => _nom.Resolved ? _nom.Db : throw new PersonalSinEmpresaException();

    /// <summary>Nombre comercial o la BBDD si no está en el catálogo.</summary>
    public string Nombre =>
        _cat.Cached.FirstOrDefault(e =>
            e.Db.Equals(Empresa, StringComparison.OrdinalIgnoreCase))?.Nombre ?? Empresa;

    public string ConnectionString
    {
        get
        {
            if (!_nom.Resolved) throw new PersonalSinEmpresaException();
            var cs = _nom.ConnectionString;
            // Runs on every read. After the first success for this database it returns at the
            // in-memory gate, but a failed install throws here instead of returning a string.
            PersonalSchema.Asegurar(_nom.Db, cs, _log);
            return cs;
        }
    }
}

/// <summary>La conexión de la empresa de Personal (<see cref="EnlaceComercialPro.Services.IConnectionStringAccessor"/>).</summary>
public sealed class PersonalConnectionAccessor : IPersonalConnectionAccessor, EnlaceComercialPro.Services.IConnectionStringAccessor
{
    private readonly IPersonalContext _p;
    public PersonalConnectionAccessor(IPersonalContext p) => _p = p;
    public string GetConexionIBC() => _p.ConnectionString;
    public string Empresa => _p.Empresa;
    /// <summary>
    /// Removes every "_ANEXO" occurrence, case-sensitively: "EMP01_ANEXO" gives "EMP01".
    /// </summary>
    public string Slug => _p.Empresa.Replace("_ANEXO", "");
}

/// <summary>
/// No hay empresa de nómina resuelta con la que trabajar.
/// </summary>
public sealed class PersonalSinEmpresaException : InvalidOperationException
{
    public PersonalSinEmpresaException()
        : base("No hay con qué empresa de nómina trabajar. Vuelva a entrar.")
    { }
}
