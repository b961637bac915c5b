using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Services.Contabilidad;

// Una empresa contable: su base, su nombre, su RFC y si ya está ligada.
public sealed record EmpresaContable(string Db, string? Nombre, string? Rfc, bool Ligada);
