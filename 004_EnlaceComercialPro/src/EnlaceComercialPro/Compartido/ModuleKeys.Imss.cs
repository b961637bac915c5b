/*
 * Written from its caller (the main file of Personal's MovimientosImssController): more keys of the
 * IMSS module. The DISPMAG per-operation type and the database of the SUA procedures are named in that
 * file (its doc comment "DIA/SEM/QNA u OPERACION" and the "EXEC Catalogos_Procesos.dbo..." statement);
 * the SUA settings' module key is the ".sua" of its comment. The payroll module key and the receipt
 * file's suffix and extension are not in the source: compile-only, they answer "".
 */
namespace EnlaceComercialPro.Modulos.Administracion;

public static partial class ModuleKeys
{
    public const string Sua = "sua";
    public const string Nom = "";
    public const string TipoOperacion = "OPERACION";
    public const string DbCatalogosProcesos = "Catalogos_Procesos";
    public const string SuffixAcuseLote = "";
    public const string ExtAcuse = "";
}
