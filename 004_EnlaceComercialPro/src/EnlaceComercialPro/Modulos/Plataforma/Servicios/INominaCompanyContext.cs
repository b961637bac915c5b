namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Expone, para la request actual, qué empresa de nómina quedó resuelta y a qué
/// base de datos apunta.
///
/// Resolución (orden): ?empresa/cookie/claim/header "CompanyIdKey" → catálogo
/// NominaEmpresa → BdNom*. Si no resuelve, el motor de nómina sigue usando la
/// base de datos por default para no romper prod (degradación suave).
/// </summary>
public interface INominaCompanyContext
{
    /// <summary>True si se resolvió una empresa de nómina válida para esta request.</summary>
    bool Resolved { get; }

    /// <summary>Clave física (BdNomJAL/NOE/BIV, o la BdNom que tenga el header) usada en SQL.</summary>
    string Db { get; }

    /// <summary>Connection string ya rebuildeado contra <see cref="Db"/> (azure__SQLAZURECONNSTR_DefaultConnection).</summary>
    string ConnectionString { get; }

    /// <summary>
    /// RFC de la empresa en sesión (Identity.Empresa.RFC, vía Login.EmpresaSesion).
    /// Independiente de <see cref="Db"/> / <see cref="CorrespondeAEmpresa"/>.
    /// </summary>
    string RfcEmpresa { get; }

    /// <summary>
    /// RFC registrado de la empresa nómina activa (NominaEmpresa.Rfc, PK del
    /// catálogo). Distinto de <see cref="RfcEmpresa"/>.
    /// </summary>
    string RfcNomina { get; }

    /// <summary>
    /// La BD de nómina a la que apunta esta request corresponde a la empresa EN
    /// SESIÓN (NO solo a un switcher ?empresa explícito)?
    /// </summary>
    bool? CorrespondeAEmpresa { get; }

    /// <summary>BD de nómina que le toca a la empresa de la SESIÓN (NominaEmpresa por overrides_json.rfc = RfcEmpresa; fallback por convención). Null solo si no se puede determinar.</summary>
    string? DbDeLaEmpresa { get; }
}
