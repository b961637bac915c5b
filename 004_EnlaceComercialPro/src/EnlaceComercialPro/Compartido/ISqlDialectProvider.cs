/*
 * ISqlDialectProvider, which ImportFitController (the EnviosCpq piece) takes in its constructor and never calls,
 * written from that caller: it names the SQL dialect of an integration. No caller uses a member,
 * so it declares none; the controller takes it as optional and no implementation is registered.
 */
namespace EnlaceSuite.Shared.Integraciones.Sql;

public interface ISqlDialectProvider
{
}
