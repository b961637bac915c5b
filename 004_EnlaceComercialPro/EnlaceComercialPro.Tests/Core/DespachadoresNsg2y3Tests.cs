using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Core;

public class DespachadoresNsg2y3Tests
{
    [Fact]
    public async Task EmpresaInicialSetup_registra_la_base_como_default_y_escribe_su_estado()
    {
        var ruta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "estado.json");
        var pool = new BridgePoolRegistry(NullLogger<BridgePoolRegistry>.Instance, new ConfigurationBuilder().Build());

        var msg = await EmpresaInicialSetup.RegistrarAsync("Server=srv1;Initial Catalog=Ventas;Integrated Security=true", pool, NullLogger.Instance, ruta);

        Assert.Contains("(pendiente)", msg);
        Assert.Equal("Ventas", pool.GetDefault()!.EmpresaId);
        Assert.Contains("\"DbName\": \"Ventas\"", File.ReadAllText(ruta));
        Directory.Delete(Path.GetDirectoryName(ruta)!, true);
    }

    [Fact]
    public async Task EmpresaInicialSetup_sin_base_no_escribe_ni_registra()
    {
        var ruta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "estado.json");
        var pool = new BridgePoolRegistry(NullLogger<BridgePoolRegistry>.Instance, new ConfigurationBuilder().Build());
        var antes = pool.GetAll().Count;

        var msg = await EmpresaInicialSetup.RegistrarAsync("Server=srv1;Integrated Security=true", pool, NullLogger.Instance, ruta);

        Assert.Contains("Skip", msg);
        Assert.False(File.Exists(ruta));
        Assert.Equal(antes, pool.GetAll().Count);
    }

    [Fact]
    public void VigenciaCertificado_es_el_fin_del_certificado()
    {
        using var rsa = RSA.Create(2048);
        var req = new CertificateRequest("CN=AAA010101AAA", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var fin = new DateTimeOffset(2030, 6, 30, 12, 0, 0, TimeSpan.Zero);
        using var cert = req.CreateSelfSigned(fin.AddYears(-4), fin);

        Assert.Equal(fin.LocalDateTime, AccesoModulos.VigenciaCertificado(cert.Export(X509ContentType.Cert), 0));
        Assert.Null(AccesoModulos.VigenciaCertificado([], 0));
    }

    [Fact]
    public void El_despachador_llega_a_las_reglas_de_finanzas_por_su_nombre_oculto()
    {
        Assert.Equal("Pagado", nsg.DispatchString("FACTURA PAGADO", 236));
        Assert.Equal("ARBOL", nsg.DispatchString("ÁRBOL", 237));
    }
}
