/*
 * Declares an immutable record whose instances compare equal when all five fields match.
 */
namespace EnlaceComercialPro.Services
{
	public record EmpresaInfo(
	string DbName,
	string DisplayName,
	string Rfc,
	bool IsActive,
	string DataSource);
}
