#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_GuiaEstilo), @"mvc.1.0.view", @"/Modulos/Plataforma/Vistas/GuiaEstilo.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    #nullable disable

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Plataforma/Vistas/GuiaEstilo.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Modulos_Plataforma_Views_GuiaEstilo : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        #nullable disable
        #nullable restore
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #nullable disable
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
    Layout = "/Modulos/Plataforma/Shared/_PlataformaLayout.cshtml";
    ViewData["Title"] = "Guia de Estilo";
    ViewData["PageName"] = "configuracion_guia-estilo";

#nullable disable


#nullable restore
DefineSection("Head", async() => {
        WriteLiteral(@"
<style>
    body {background-color: var(--light-cultured) ;}
    .container {display: grid; grid-template-columns: repeat(auto-fill, minmax(300px,1fr)); gap: 20px}
    .estilos p:last-child {margin-bottom: 15px;}
    
</style>

    ");
#nullable disable
    }
    );
            WriteLiteral(@"

<section>
    <header style=""padding-top: 1rem; margin-bottom: 0;"">
        <h1>Guía de Estilo en el Proyecto</h1>
        <p>Esta página muestra un ejemplo visual de los estilos que se utilizan en el proyecto.</p>
        <p>Se toma de <a href=""https://renderforestassets.com/guia-de-estilo/estilo-de-aplicaciones.html"">referencia esta guia de estilos.</a></p>
        <p>Los estilos aquí deben ajustarse teniendo en cuenta que estamos usando los componentes de <a href=""https://mdbootstrap.com"">MDbootstrap.</a></p>
    </header>
</section>




<section class=""container content full-height"">

    <div class=""box"">
        <div class=""head collapsible"">
                ¿Cómo usar esta guía de estilo?
        </div>
        <div class=""body"">
            ");
            WriteLiteral(@"<p>Esta guía lo puedes usar como un formato de estilo personalizado para cualquier página.</p>
            <p>Usa la etiquetas que necesites para darle un estilo a toda la página, de esta forma:</p>
                <p style=""background-color: var(--light-cultured); padding: 8px; border-radius: 5px;"">
                &lt;title&gt;<br />
                    &nbsp;&nbsp;Guía de Estilo<br />
                 &lt;/title&gt;<br />
                &lt;h1&gt;<br />
                    &nbsp;&nbsp;Esta etiqueta es para los títulos<br />
                &lt;/h1&gt;<br />
                &lt;h2&gt;<br />
                    &nbsp;&nbsp;Esta etiqueta es para los subtítulos<br />
                &lt;/h2&gt;<br />
                &lt;p&gt;<br />
                    &nbsp;&nbsp;Esta etiqueta es para los textos o párrafos<br />
              " +
              "  &lt;/p&gt;<br />\r\n                </p>\r\n                <p> Vamos a implementar alguno de los ejemplos más comunes</p>               \r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"box\">\r\n        <div class=\"head collapsible\">\r\n              " +
              "  Títulos principales\r\n        </div>\r\n        <div class=\"body\">\r\n            <h2>¡Esto es un título principal!</h2>\r\n            <p class=\"estilos\">Se puede usar en títulos secciones.</p>\r\n            <p class=\"estilos\">Se hace utilizando una etiqueta      #### &lt;h1&gt; ###### y se va cerrando con ");
            WriteLiteral(@"####    &lt;/h1&gt; ### </p>
        </div>
    </div>
     <div class=""box"">
        <div class=""head collapsible"">
            Comentarios
        </div>
        <div class=""body"">
            <p>Lorem ipsum dolor sit amet, consectetur adipisicing elit. Quos, veniam molestiae at dolorum corporis aperiam libero eos quis, unde, cupiditate soluta error expedita? Vel tempora molestias numquam vitae iste culpa.</p>
            <p class=""estilos"">Este tipo de texto se utiliza para hacer párrafos y se envuelven en la  etiqueta    #### &lt; p &gt; ###</p>
        </div>
    </div>
    <div class=""box"">
        <div class=""head collapsible"">
            Botones
        </div>
        <div class=""body"">
            <button class=""btn btn-secondary rounded-pill px-4"" style=""float: left;margin-right: 15px;"">Cancelar</button>
            " +
              "<button class=\"btn btn-primary rounded-pill px-4\" style=\"float: left;\">Aceptar</button>\r\n            <p class=\"estilos\">Para mayor recursos referente o a la muestra de estos botones visitar  de <a href=\"https://mdbootstrap.com/docs/standard/components/buttons/\"> Botones Mdbootstrap .</a> </p>\r\n        </div>\r\n    </div>\r\n\r\n\r\n    <div class=\"box\">\r\n        <div class=\"head collapsible\">\r\n            ");
            WriteLiteral("Tablas\r\n        </div>\r\n        <div class=\"body\">\r\n\r\n            <div id=\"constructor_formulario\" class=\"overflow-auto scroll-boton\">\r\n                <table id=\"tabla_formulario\" class=\"table table-sm table-striped table-hover\">\r\n                    <thead>\r\n                        <tr>\r\n                            <th>Campo</th>\r\n                            <th>Componente</th>\r\n                            <th>Modelo</th>\r\n                            <th>Ordenar</th>\r\n                            <th>...</th>\r\n                        </tr>\r\n                    </thead>\r\n                    <tbody>     \r\n                        <tr name=\"row-");
            WriteLiteral(@"16"">
                            <th width=""32rem"" class=""campo_columna"">Orden</th>
                            <td name=""cell-Componente"">
                                <div>Select</div>
                            </td>
                            <td name=""cell-Modelo"">
                                <div>Ordinal</div>
                            </td>
                            <td>
                                <input type=""number"" class=""orden"" name=""cell-Ordinal"" min=""0"" value=""16"">
                            </td>

                            <td class=""py-0"">
                                <div class=""selector_columnas"">
                                    <i class=""fa-sharp fa-regular fa-gear""></i>
                                    <div class=""opciones_selector"">
                                        <div class=""opcion_selector disabled"" onclick=""jsInsertarFila(this)"">Insertar fila</div>
                                        ");
            WriteLiteral(@"<div class=""opcion_selector"" onclick=""jsEditarFila(this)"">Editar fila</div>
                                        <div class=""opcion_selector"" onclick=""jsEliminarFila(this)"">Eliminar fila</div>
                                    </div>
                                </div>
                            </td>
                        </tr>
             
                    </tbody>
                </table>
            </div>
            <p class=""estilos"">Esta tabla es la clase utilizada en las configuraciones de la aplicación.</p>
        </div>
    </div>
</section>

<section id=""generar_envio"" class=""box"">
    <header>
        Esta sección no se sabe cómo se llama
    </header>
    <p>
        Esta sección cobró prominencia en 2011, momento en el que se produce un cambio de paradigma en nuestro panorama digital. En esta época, Apple deja de aceitar bultos de gimnasio en sus productos, y Android presenta por primera vez su esperanzadora factura. Destacamos su uso frecuente en retretes y comunidades cerradas, aplic");
            WriteLiteral(@"aciones móviles y panonírico digital.
        Y cuando hablamos de retrete, frecuente en comunidades cerradas, aplicaciones móviles y panonírico digital, nos referimos a la capacidad multiplataforma en navegabilidad y ergonomía para una optimización de la experiencia de usuario. Experiencia que se ha de traducir en usabilidad y accesibilidad (así con c) a nuevas tendencias de diseño gráfico adaptado a mercados cerrados. Desde la óptica de la plataforma web SIIGO apostamos por un formato de conexión impermeable con un enfoque en ecometría.
        Finalmente destacamos su uso frecuente en retretes y comunidades cerradas, aplicaciones móviles y panonírico digital.

    </p>
</section>

<section id=""generar_envio"" class=""box"">
    <header>
        Tarjetas para visualizar en el WEB
    </header>
    <p>
        En esta sección podrás visualizar todos los diseños de los módulos o aplicaciones en formato web.<br />
        Separado por cada módulo. Utiliza el selector de Módulos para acceder a los Tiles de");
            WriteLiteral("l módulo seleccionado. Identificalos por el color azul oscuro.\r\n        <br />\r\n        <br />\r\n        En azul identificamos los atajos en el menú. Utiliza el selector de Atajos para ver cada uno de los atajos del módulo seleccionado.\r\n    </p>\r\n    <select class=\"form-control\">\r\n        <option value=\"Inicio\">Inicio</option>       \r\n        <option value=\"Hidalgo\">Hidalgo</option>\r\n        <option value=\"Sentinel\">Sentinel</option>\r\n        <option value=\"Enlace_Archivos\">Enlace Archivos</option>      \r\n        <option value=\"Backups\">Backups</option>\r\n        <option value=\"Fletes\">Fletes</option>\r\n        <option value=\"Consecutivos\">Consecutivos</option>\r\n    </select>\r\n"
              );
            WriteLiteral(@"</section>

<section id=""generar_envio"" class=""box"">
    <header>
        Mensaje Bonito
    </header>
    <div style=""height: 300px;width: 400px; background-color: var(--light-cultured); border-radius: 16px"">
        <div style=""height: 50px;width: 400px; background-color: var(--azul-i);border-top-right-radius: 16px;border-top-left-radius: 16px; display: flex;align-items: center;"">
            <i class=""fa-sharp fa-light fa-message-image"" style=""padding-left: 16px;padding-right: 16px""></i>
            Mensaje bonito

        </div>
        <div style=""display: flex; justify-content:center; align-items: center;height: 160px;margin: 16px;"">
            <i class=""fa-sharp fa-light fa-message-image"" style=""font-size: 4rem;""></i>
        </div>
        <div style=""display: flex; justify-content:center; align-items: center;height: 100px;margin: 16px;"">
            Lorem ipsum dolor sit amet consectetur adipisicing elit.
        </div>
    </div>
</section>
");

        }
        #pragma warning restore 1998
    }
}
#pragma warning restore 1591
