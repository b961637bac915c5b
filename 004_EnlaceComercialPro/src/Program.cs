/*
 * Starts the web host in a fixed order: it resolves the content root, builds the host, wires
 * connection resolution, initialises shared state, and maps endpoints before running. If the port
 * is busy, it prints a red notice and exits with code 1. Any other startup error prints its
 * message and inner detail before the same exit.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Connections;

var contentRoot = Arranque.ResolverRaizContenido(args);
// The content root is resolved first because WebApplicationOptions is where it must be supplied
// when the builder is created.
var builder = WebApplication.CreateBuilder(new WebApplicationOptions
{
    Args = args,
    ContentRootPath = contentRoot
});
var directorioDatos = Arranque.PrepararDirectorioDatos(builder, contentRoot);

Arranque.AgregarRegistro(builder.Services);
Arranque.AgregarConfiguracion(builder.Services, builder.Configuration);
// This takes the data folder as input, so it must follow PrepararDirectorioDatos, and the returned
// port is later handed to ConfigurarPipeline.
var puerto = Arranque.ConfigurarPuerto(builder, directorioDatos);
Arranque.AgregarOpciones(builder.Services);
Arranque.AgregarProteccionDatos(builder.Services, Arranque.RutaClaves(builder.Environment));

Arranque.AgregarServiciosWeb(builder.Services);
Arranque.AgregarAutenticacion(builder.Services);
Arranque.AgregarAutorizacion(builder.Services);
Arranque.AgregarAntiforgery(builder.Services);
Arranque.AgregarClientesHttp(builder.Services);
Arranque.AgregarCache(builder.Services);
Arranque.AgregarPersistencia(builder.Services);
Arranque.AgregarCorreo(builder.Services);
Arranque.AgregarCalendario(builder.Services);
Arranque.AgregarDocumentos(builder.Services);
Arranque.AgregarPlantillas(builder.Services);
Arranque.AgregarAutomatizacion(builder.Services);
Arranque.AgregarSanitizacion(builder.Services);
Arranque.AgregarModulosPlataforma(builder.Services);
Arranque.AgregarModulosComerciales(builder.Services);
Arranque.AgregarTareasSegundoPlano(builder.Services);
Arranque.AgregarMigraciones(builder.Services);
Arranque.AgregarDiagnostico(builder.Services);

Arranque.ConfigurarHost(builder);

var app = builder.Build();

// The lambda resolves PersonalBases from the built container on each call, so it can only be
// supplied after Build.
Arranque.UsarResolverConexion(cs => app.Services.GetRequiredService<PersonalBases>().ConexionComercialPara(cs));

var appState = app.Services.GetRequiredService<AppStateService>();
Arranque.ValidarServicios(app.Services);

await Arranque.InicializarAsync(app, appState);

Arranque.ConfigurarPipeline(app, puerto, appState);
// When the connection string changes, the callback reruns connection setup against the same shared
// state instance.
Arranque.UsarAlCambiarConexion(app, cs => Arranque.ReiniciarConexionAsync(app, appState, cs));
Arranque.MapearPaginas(app);
Arranque.MapearApi(app);
Arranque.MapearHubs(app);
Arranque.MapearArchivos(app);

try
{
    // This is registered before Run, which blocks until shutdown, and the announcement fires once
    // the server has started.
    app.Lifetime.ApplicationStarted.Register(() => Arranque.AnunciarInicio());
    app.Run();
}
catch (IOException ex) when (ex.InnerException is AddressInUseException
                             || ex.Message.Contains("address already in use")
                             || ex.Message.Contains("Only one usage of each socket address"))
{
    // The filter above matches the typed inner exception and the differing address-in-use messages
    // across platforms.
    Console.ForegroundColor = ConsoleColor.Red;
    Console.WriteLine("No se pudo iniciar: el puerto ya está en uso. " + ex.Message);
    Console.WriteLine("Cierre la otra instancia e intente de nuevo.");
    Console.ResetColor();
    Environment.Exit(1);
}
catch (Exception ex)
{
    Console.ForegroundColor = ConsoleColor.Red;
    Console.WriteLine("Error al iniciar: " + ex.Message);
    if (ex.InnerException != null)
    {
        Console.WriteLine("Detalle: " + ex.InnerException.Message);
    }
    Console.ResetColor();
    Environment.Exit(1);
}
