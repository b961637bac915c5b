/*
 * Checks that template synchronisation asks Meta's Graph API for the cs_reason field. An HTTP fake
 * records each request and answers with an empty data list. The business account id and token come
 * from in-memory configuration.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Tests.Integraciones;
using EnlaceComercialPro.Tests.Soporte;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>The WhatsApp template catalogue, synchronised from Meta's Graph API.</summary>
public class WhatsAppPlantillasTests
{
    [Fact]
    public async Task Sincronizar_PideAMetaElCsReasonQueGuardaDeCadaPlantilla()
    {
        var meta = new HttpFalso(_ => HttpFalso.Texto("{\"data\":[]}"));
        var cfg = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string?>
        {
            ["WHATSAPP_BA_ID"] = "1234",
            ["META_PLANTILLAS_TOKEN"] = "tok",
        }).Build();
        var svc = new WhatsAppPlantillasService(Grabadora.Crear<ICrmDbContext>().Falso, cfg, meta, NullLogger<WhatsAppPlantillasService>.Instance);

        var (ok, _, _) = await svc.SincronizarAsync();

        // An empty template list makes the sync report failure. Even so, exactly one request must
        // have been sent, and its query must name cs_reason.
        Assert.False(ok);
        Assert.Contains("cs_reason", Assert.Single(meta.Peticiones).RequestUri!.Query);
    }
}
