/*
 * Checks that an empty file name is never taken as a backup file, with or without a company name.
 */
using EnlaceComercialPro.EnlaceNET;

namespace EnlaceComercialPro.Tests.Core;

public class ResguardoBaseTests
{
    [Fact]
    public void UnNombreVacioNuncaEsArchivoDeResguardo()
    {
        Assert.False(ResguardoBase.EsArchivoDeResguardo(""));
        Assert.False(ResguardoBase.EsArchivoDeResguardo("", "ctEmpresa"));
    }
}
