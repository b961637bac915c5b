#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Modulos_Inventarios_Views_HerramientasMasivas), @"mvc.1.0.view", @"/Modulos/Inventarios/Views/HerramientasMasivas.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
#nullable restore
#line 1 "C:\Users\usuario\source\repos\Enlace2_Admin_Pro_mio\EnlaceComercialPro\Modulos\Inventarios\Views\HerramientasMasivas.cshtml"
using EnlaceComercialPro.Models;

#line default
#line hidden
#nullable disable
    using Microsoft.AspNetCore.Razor;
    using Microsoft.AspNetCore.Razor.Runtime;
    using Microsoft.AspNetCore.Razor.TagHelpers;
    using Microsoft.AspNetCore.Mvc.Razor.TagHelpers;
    using Microsoft.AspNetCore.Html;
    using Microsoft.AspNetCore.Mvc.ModelBinding;
    using Microsoft.AspNetCore.Mvc.ModelBinding.Validation;
    using EnlaceComercialPro.TagHelpers;

    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Modulos/Inventarios/Views/HerramientasMasivas.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Modulos_Inventarios_Views_HerramientasMasivas : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        private static readonly global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute __tagHelperAttribute_0 = new global::Microsoft.AspNetCore.Razor.TagHelpers.TagHelperAttribute("src", "~/js/herramientas-masivas.js", global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperExecutionContext __tagHelperExecutionContext;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner __tagHelperRunner = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperRunner();
        private string __tagHelperStringValueBuffer;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __backed__tagHelperScopeManager = null;
        private global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager __tagHelperScopeManager
        {
            get
            {
                if (__backed__tagHelperScopeManager == null)
                {
                    __backed__tagHelperScopeManager = new global::Microsoft.AspNetCore.Razor.Runtime.TagHelpers.TagHelperScopeManager(StartTagHelperWritingScope, EndTagHelperWritingScope);
                }
                return __backed__tagHelperScopeManager;
            }
        }
        private global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper;
        private global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper;
        private global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper;
        #pragma warning disable 1998
        public override async global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\Users\usuario\source\repos\Enlace2_Admin_Pro_mio\EnlaceComercialPro\Modulos\Inventarios\Views\HerramientasMasivas.cshtml"
  
    ViewData["Title"] = "Herramientas Masivas de Inventario";
    ViewData["Subtitle"] = "Generación y sincronización masiva desde Google Sheets";
    Layout = "~/Views/Shared/_AdminLayout.cshtml";
    var cspNonce = Context.Items["CspNonce"] as string ?? "";

#line default
#line hidden
#nullable disable

            WriteLiteral("\r\n");
            Write(Html.AntiForgeryToken());
            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral("\r\n");
            }
            );
            WriteLiteral(@"

<!-- Bootstrap para modales -->
<div class=""contenedor-principal"" id=""app"">

    <!-- Título -->
    <div class=""elemento-animado"">
        <h1 class=""titulo-principal"">Herramientas Masivas de Inventario</h1>
        <p class=""subtitulo"">Generación y sincronización masiva desde Google Sheets</p>
    </div>


    <div class=""tarjeta-vistosa acento-purpura elemento-animado"">
        <div class=""encabezado-tarjeta"">
            <h3 class=""titulo-tarjeta"">
                <span class=""icono-titulo"">📊</span>
                Opcion 1: Generador de Concentrado (SKUs)
            </h3>
        </div>

        <div class=""contenido-tarjeta"">
            <div class=""mb-3"">
                <label for=""gidIds"" class=""etiqueta-campo"">
                    <span class=""icono-etiqueta"">🆔</span>
                    GID de Hoja ""Ids"" (Origen)
                </label>
                <div class=""input-expandible"">
                    <input type=""text"" id=""gidIds"" class=""campo-entrada expandible"" placeholder=""Ej. 123456789""");
            BeginWriteAttribute("value", " value=\"", 5395, "\"", 5403, 0);
            EndWriteAttribute();
            WriteLiteral(@" />
                </div>
                <small class=""texto-ayuda"">Pestaña que contiene los códigos (Fila 1).</small>
            </div>

            <div class=""mb-3"">
                <label for=""gidPlantilla"" class=""etiqueta-campo"">
                    <span class=""icono-etiqueta"">📋</span>
                    GID de Hoja ""Plantilla"" (Modelo)
                </label>
                <div class=""input-expandible"">
                    <input type=""text"" id=""gidPlantilla"" class=""campo-entrada expandible"" placeholder=""Ej. 987654321""");
            BeginWriteAttribute("value", " value=\"", 6123, "\"", 6131, 0);
            EndWriteAttribute();
            WriteLiteral(@" />
                </div>
            </div>

            <div class=""mb-3"">
                <label class=""etiqueta-campo"">
                    <span class=""icono-etiqueta"">🔗</span>
                    URL del Modelo (Plantilla Base)
                </label>
                <div class=""url-modelo-externo"">
                    <div class=""input-expandible"">
                        <input type=""text""
                               id=""urlModelo""
                               class=""campo-entrada expandible en-rojo""
                               readonly");
            BeginWriteAttribute("value", "\r\n                               value=\"", 6820, "\"", 6828, 0);
            EndWriteAttribute();
            WriteLiteral(@" />
                    </div>
                    <small class=""texto-ayuda"">
                        Por favor recuerda que al abrir parte del Modelo eliminaras solo la información de Ejemplo.
                        \n ** IMPORTANTE AL ABRIR EL MODELO CREA UNA COPIA Y TRABAJA DE ESA DE LO CONTRARIO NO FUNCIONARA O SE ALTERARA EL FORMATO;
                    </small>
                </div>
            </div>

            <hr class=""separador"" />

            <div class=""mb-3"">
                <label class=""etiqueta-campo"">
                    <span class=""icono-etiqueta"">🔗</span>
                    URL del Agregado de prod
                </label>
                <div class=""url-modelo-externo"">
                    <div class=""input-expandible"">
                        <input type=""text""
                               id=""urlDatasetExterno""
                               class=""campo-entrada expandible en-azul""
                               readonly");
            BeginWriteAttribute("value", "\r\n                               value=\"", 7710, "\"", 7718, 0);
            EndWriteAttribute();
            WriteLiteral(@" />
                    </div>

                    <small class=""texto-ayuda"">
                        (Opcional) Pega el Google Sheet donde están tus productos y atributos.
                        (Opcional) EJEMPLO  https://hojas.example/spreadsheets/d/ejemplo/edit
                    </small>
                </div>
            </div>


            <div class=""d-flex gap-3 mt-4"">
                <button type=""butt");
            WriteLiteral(@"on"" id=""btnGenerarFormulas"" class=""boton boton-primario boton-con-icono"">
                    <span class=""icono-boton"">✨</span>
                    Generar Concentrado
                </button>
                <button type=""button"" id=""btnImportarVersiones"" class=""boton boton-secundario boton-con-icono"">
                    <span class=""icono-boton"">📥</span>
                    Importar Versiones Anteriores
                </button>
            </div>
        </div>
    </div>

    <!-- Tarjeta 2: Descargador Masivo de Imágenes -->
    <div class=""tarjeta-vistosa acento-turquesa elemento-animado"">
        <div class=""encabezado-tarjeta"">
            <h3 class=""titulo-tarjeta"">
                <span class=""icono-titulo"">📥</span>
                Opcion 2: Descargador Masivo de Imágenes
            </h3>
        </div>

        <div class=""contenido-tarjeta"">
            <div class=""grupo-opciones"">
                <div class=""opcion-item"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">⬆️</span>
     ");
            WriteLiteral(@"                       <h5>Imágenes que subirás a la tienda</h5>
                        </div>
                        <input type=""checkbox"" name=""opcDescargar"" value=""subir"" checked>
                    </div>
                </div>
                <div class=""opcion-item"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">📦</span>
                            <h5>Imágenes depositadas en CONCEPTO TFR (solo LUSQTOF01)</h5>
                        </div>
                        <input type=""checkbox"" name=""opcDescargar"" value=""tfr"">
                    </div>
                </div>
                <div class=""opcion-item"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">🌐</span>
                            <h5>Imágenes depositadas en CONCEPTO WEB (mayoreo y detalle)</h5>
                        </div>
                        <input t");
            WriteLiteral(@"ype=""checkbox"" name=""opcDescargar"" value=""web"">
                    </div>
                </div>
            </div>

            <div class=""nota-importante"">
                <strong>ℹ️ Importante:</strong> Utiliza este descargador para actualizar agregados de productos, campañas o cambios en foto o alguna actualizacion rapida a
                la tabla ""Productos"".En el generador de concentrado, solo es necesario abrir la hoja base por
                primera vez; en futuras ocasiones la herramienta creará su propia copia.
            </div>

            <button type=""button"" id=""btnDescargarMasivo"" class=""boton boton-primario boton-grande boton-con-icono"">
                <span class=""icono-boton"">🚀</span>
                Generar consulta y descargar Imagenes
            </button>

            <div id=""resultadoSQL"" class=""d-none mt-4"">
                <h5 class=""titulo-seccion""><em class=""fa-solid fa-code""></em> Resultado de la Consulta SQL</h5>
                <div class=""area-resultado"">
                    <textarea id=""txtSqlResult"" class=""expandible"" readonly></textarea>
                </div>
                <button type=""button"" id=""btnCopiarSQL"" c");
            WriteLiteral(@"lass=""boton boton-secundario boton-con-icono"">
                    <span class=""icono-boton"">📋</span>
                    Copiar SQL
                </button>
                <button  type=""button"" id=""btnCopiarSQLExcel"" class=""boton boton-secundario  boton-con-icono"">
                    <span class=""icono-boton"">📋</span>
                    Copiar Excel
                </button>
            </div>
        </div>
    </div>

    <!--  Tarjeta 3: Actualizador de Stock Masivo y sube primero tu llave el archivo que genera el ERP -->
    <div class=""tarjeta-vistosa acento-rojo elemento-animado"">
        <div class=""encabezado-tarjeta"">
            <h3 class=""titulo-tarjeta"">
                <span class=""icono-titulo"">📦</span>
                Opcion 3: Actualizador de Stock Masivo
            </h3>
        </div>

        <!-- ESTE ES EL NUEVO CONTENEDOR CENTRADO -->
        <div class=""zona-carga-simple"">

            <h4 class=""titulo-seccion"">
                <span class=""icono-etiqueta"">🔍</span>
                E");
            WriteLiteral(@"scanerear codigos en consola y subir los archivos
            </h4>

            <div class=""nota-importante"">
                <div class=""texto-ayuda"">
                    •  Ingresa a la herramienta del ERP que exporta a Excel;
                </div>
                <div class=""texto-ayuda"">• Completa los campos obligatorios.</div>
                <div class=""texto-ayuda"">• Haz clic en el botón indicado para ejecutar el reporte.</div>
                <div class=""texto-ayuda"">• Descarga el archivo Excel resultante a tu PC y pasalo.</div>
                <div class=""texto-ayuda"">• Arrastra el archivo Excel exportado y soltarlo en la zona ""Subir archivo ERP"".</div>
            </div>

            <div class=""drop-area"" id=""dropAreaWrapper"">
                <input type=""file"" id=""fileErp"" accept="".xlsx"" class=""input-file-hidden"" />
                <label for=""fileErp"" class=""label-file"">
                    <span class=""icono-boton"">🧾</span>
                    Seleccionar archivo ERP
                </label>
            </div>

            <span id=""fileNameErp"" class=""texto");
            WriteLiteral(@"-ayuda"">Ningún archivo de ERP seleccionado</span>
        </div>

        <div class=""contenido-tarjeta mt-4"">
            <div class=""grupo-opciones"">
                <div class=""opcion-item"" style=""border-left-color: var(--texto-principal);"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">🔄 Actualizar Silver: </span>
                            <h6 class=""margen-0"">Actualiza el precio base *(Mayoreo $100)* y el campo aparecera como ""Activo"" inmediatamente los clientes lo podran redimir inmediatamente.</h6>
                        </div>
                        <input type=""checkbox"" id=""opcSilver"" checked>
                    </div>
                </div>


                <div class=""opcion-item"" style=""border-left-color: #10b981;"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">🔄 Actualiz");
            WriteLiteral(@"ar Minoreo:</span>
                            <h6 class=""margen-0"">Actualiza el precio base *(Minoreo $101)* y el campo aparecera como ""Bloqueado"" tardara 24 hrs para desbloquearse si y sol si hay un nuevo registro mayor.</h6>
                        </div>
                        <input type=""checkbox"" id=""opcMinoreo"" checked>
                    </div>
                </div>


                <div class=""opcion-item"" style=""border-left-color: #10b981;"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">💵 Precio Catálogo:</span>
                            <h6 class=""margen-0""> Actualiza el precio catalogo que da paso a la seccion de redimir Puntos en ""Fortaleza y Fidelidad"" que sera inmediato ayuda a compactar el margen de redencion"".</h6>
                        </div>
                        <input type=""checkbox"" id=""opcCatalogo"" checked>
                    </div>
                </div>

  ");
            WriteLiteral(@"              <div class=""opcion-item"" style=""border-left-color: #3b82f6;"">
                    <div class=""opcion-header"">
                        <div class=""encabezado-con-icono"">
                            <span class=""icono-etiqueta"">📦 Inventario Web</span>
                            <h6 class=""margen-0"">Actualiza la existencia inmediata de cada SKU y el campo aparecera como ""Activo"" inmediatamente si existencia actualizada sea mayor a 0.</h6>
                        </div>
                        <input type=""checkbox"" id=""opcInventario"" checked>
                    </div>
                </div>
            </div>

            <button id=""btnProcesarStock""
                    class=""boton boton-exito boton-grande boton-con-icono boton-animado"">
                <span class=""icono-boton"">⚡</span>
                Procesar y actualizar
            </button>
        </div>
    </div>

    <!-- Modal: Subir Versiones Anteriores -->
    <div id=""mod");
            WriteLiteral(@"alVersiones"" tabindex=""-1"" style=""display: none;"">
        <div class=""modal-dialog modal-lg modal-dialog-centered"">
            <div class=""modal-content border-0 shadow-xl rounded-xl overflow-hidden"">

                <!-- Encabezado -->
                <div class=""modal-header gradiente-tarjeta bg-gradient pointer-events-auto"">
                    <h5 class=""modal-title fw-bold d-flex align-items-center"">
                        <span class=""fs-4 me-2"">📥</span> Subir Archivos Anteriores a Tabla Resumen
                    </h5>
                    <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal"" aria-label=""Close""></button>
                </div>

                <!-- Cuerpo -->
                <div class=""modal-body bg-light"">
                    <div class=""tarjeta-vistosa acento-naranja shadow-sm border-0"">
                        <div class=""contenido-tarjeta"">

                            <!-- Instrucciones -->
                            <div class=""distintivo-info mb-3");
            WriteLiteral(@" w-100 d-flex align-items-center gap-2"">
                                <span class=""fs-5"">ℹ️</span>
                                <small class=""fw-bold mb-0"">
                                    Puedes seleccionar múltiples archivos generados y guardados previamente (.xlsx,
                                    .xls, .csv).
                                    El sistema añadirá sus filas a la hoja resumen que acabas de generar.
                                </small>
                            </div>

                            <!-- Zona de selección -->
                            <div id=""zonaSeleccion"" class=""zona-subida position-relative text-center p-5 border-2 border-dashed border-secondary rounded-3 bg-body transition-all"" style=""cursor: pointer;"">
                                <input type=""file"" id=""inputUploadVersiones"" multiple accept="".xlsx,.xls,.csv"" class=""position-absolute top-0 start-0 w-100 h-100 opacity-0"" style=""cursor: p");
            WriteLiteral(@"ointer;"">
                                <div id=""placeholderVersiones"" class=""d-block"">
                                    <div class=""display-4 mb-3"">📂</div>
                                    <p class=""fw-semibold mb-1 text-body"">Click o Arrastrar aquí</p>
                                    <small class=""text-muted"">Selecciona los archivos exportados anteriormente</small>
                                </div>
                            </div>

                            <!-- Lista de archivos -->
                            <div id=""listaNombresVersiones"" class=""d-none mt-4"">
                                <div class=""card bg-body border shadow-sm"">
                                    <div class=""card-header bg-light-subtle py-2"">
                                        <small class=""fw-bold text-success"">✅ <span
                                                id=""conteoArchivos"">0</span> archivos seleccionados
                                        </small>
                                    </div>
                                    <div id=""ul");
            WriteLiteral(@"VersionesLog"" class=""card-body p-0 list-group list-group-flush"" style=""max-height: 200px; overflow-y: auto;"">
                                    </div>
                                </div>

                                <div class=""d-flex gap-2 mt-3"">
                                    <button id=""btnLimpiarArchivos"" class=""boton boton-secundario boton-pequeno w-100"">🧹
                                        Limpiar Lista</button>
                                    <button id=""btnConfirmarVersiones"" class=""boton boton-exito boton-pequeno w-100"">⬇️
                                        Importar a Excel!</button>
                                </div>
                            </div>
                        </div>
                    </div>
                </div>

            </div>
        </div>
    </div>

    <!-- Modal de Auth Google Drive (Para Tarjeta 1) -->
    <div id=""mod");
            WriteLiteral(@"alAuth"" tabindex=""-1"" style=""display: none;"">
        <div class=""modal-dialog modal-lg modal-dialog-centered"">
            <div class=""modal-content border-0 shadow-xl rounded-xl overflow-hidden"">

                <!-- Encabezado -->
                <div class=""modal-header gradiente-tarjeta bg-gradient pointer-events-auto"">
                    <h5 class=""modal-title fw-bold d-flex align-items-center"">
                        <span class=""fs-4 me-2"">🔐</span> Configuración y Autenticación
                    </h5>
                    <button type=""button"" class=""btn-close""
                            data-bs-dismiss=""modal""
                            aria-label=""Cerrar""></button>
                </div>

                <!-- Cuerpo -->
                <div class=""modal-body bg-light"">
                    <div class=""tarjeta-vistosa acento-purpura mb-0 shadow-sm"">
                        <div class=""contenido-tarjeta"">

                            <div class=""grupo");
            WriteLiteral(@"-botones d-flex justify-content-center pointer-events-auto mt-4"">
                                <button id=""btnLoginPro""
                                        type=""button""
                                        class=""boton boton-circular btn-login-pro bg-primary text-white shadow-sm boton-animado pointer-events-auto d-inline-flex align-items-center justify-content-center gap-2"">
                                    <span class=""icono-boton"">🔗</span>
                                    Vincular con Google
                                </button>
                            </div>

                            <div class=""distintivo-advertencia w-100 justify-content-center mt-4 mb-3"">
                                <span class=""fs-5 me-2"">⚠️</span>
                                Primera vez: primero sigue los tres pasos y autoriza, después pega tu
                                llave y finalmente dale al botón verde ""Vincular con Google"" y eso
                            ");
            WriteLiteral(@"    finalmente continua.
                            </div>

                            <div class=""area-registro text-center mb-4"">
                                <div class=""texto-ayuda"" id=""chkClientEmail"">...</div>
                            </div>

                            <hr class=""separador my-3"" />

                            <h5 class=""titulo-seccion mb-3"">
                                <span class=""fs-5 me-2"">🧪</span> Configuración: (importante pegar tu llave .json"")
                            </h5>

                            <div class=""grupo-opciones"">

                                <div class=""opcion-item acento-verde"">
                                    <div class=""opcion-header"">
                                        <span class=""fw-bold text-success fs-5""><em
                                                class=""fa-solid fa-1""></em></span>
                                        <p>Comparte tu Google Sheet con este correo y asignale poder de editor.</p>
                    ");
            WriteLiteral(@"                </div>
                                </div>

                                <div class=""opcion-item acento-naranja"">
                                    <div class=""opcion-header"">
                                        <span class=""fw-bold text-warning fs-5""><em
                                                class=""fa-solid fa-2""></em></span>
                                        <p>Comparte tu carpeta de Drive con este correo con permiso de <strong>editor</strong>.</p>
                                    </div>
                                </div>

                                <div class=""opcion-item acento-turquesa"">
                                    <div class=""opcion-header"">
                                        <span class=""fw-bold text-info fs-5""><em
                                                class=""fa-solid fa-3""></em></span>
                                        <p>Pega la <strong>Llave (.json)</strong> en el campo de abajo y dale al boton
                                            verde superior.");
            WriteLiteral(@"</p>
                                    </div>
                                </div>
                            </div>

                            <div class=""campo-grupo mt-4"">
                                <textarea id=""credInput"" class=""campo-entrada area-expandible input-mono""
                                          rows=""5""
                                          placeholder=""Pega aquí tu llave JSON de Google Cloud Console...""></textarea>
                                <small class=""texto-ayuda mt-2 d-block"">
                                    <strong>Nota:</strong> P.D alivianando la consulta

                                    recuerda que no es necesario ingresar a la hoja para llenar datos, solo abrir la
                                    herramienta y el sistema se encargará de atender tu solicitud.
                                </small>
                            </div>

                            <div class=""boton-box");
            WriteLiteral(@"e-centro mt-4 justify-content-end gap-3"">
                                <button type=""button"" id=""btnLimpiarCred""
                                        class=""boton boton-peligro boton-con-icono"">
                                    <span class=""icono-boton"">🗑️</span> Eliminar llave
                                </button>
                            </div>

                        </div>
                    </div>
                </div>

                <!-- Pie de modal -->
                <div class=""modal-footer bg-light""></div>

            </div>
        </div>
    </div>

    <!--  modal: Vista previa  -->
    <div id=""modalPreview"" tabindex=""-1"" style=""display:none"">
        <div class=""modal-dialog modal-xl modal-dialog-centered"">
            <div class=""modal-content border-0 shadow-xl rounded-xl overflow-hidden"">

                <!-- Encabezado -->
                <div class=""modal-header gradiente-");
            WriteLiteral(@"tarjeta bg-gradient d-flex flex-wrap justify-content-center align-items-center gap-2 position-relative pb-5"">
                    <div class=""w-100 d-flex justify-content-between align-items-center"">
                        <h5 class=""modal-title fw-bold d-flex align-items-center"">
                            <span class=""fs-4 me-2"">👀</span> Vista previa de cambios
                        </h5>
                        <button type=""button"" class=""btn-close"" data-bs-dismiss=""modal""
                                aria-label=""Cerrar""></button>
                    </div>

                    <div class=""position-absolute bottom-0 start-50 translate-middle mb-n5 w-75 z-3"">
                        <div id=""grupoFactorStock""
                             class=""opcion-item shadow-sm border border-light bg-white rounded-pill mb-0 d-flex align-items-center justify-content-center w-80 flex-nowrap opcion-animada transition-expand gap-2 px-3"">
                            <div class=""fw-bold text-nowrap d-flex align-items-center tex");
            WriteLiteral(@"t-secondary gap-1"" style=""font-size: 0.75rem;"">
                                <span class=""fs-6"">✖️</span>
                                <div><strong>Multip. Stock:</strong></div>
                                <div id=""solo""></div>
                                <div class=""label-antiguo me-1"">* </div>
                                <input type=""number"" id=""factorStockModal"" min=""1"" value=""1""
                                       class=""campo-entrada input-compacto text-center fw-bold px-0""
                                       style=""width: 100px; border-radius: 20px !important; font-size: 0.75rem;"" />
                            </div>

                            <label class=""text-decoration-none text-secondary fw-bold d-flex align-items-center m-0 px-2 py-1 rounded-pill transition-all hover-bg-warning-soft ms-auto"">
                                <span class=""d-flex align-items-center gap-1 nowrap-text interruptor-pro p-1 lado");
            WriteLiteral(@""" style=""transform-origin: left center;"">
                                    <span class=""fs-6"">🔄</span>
                                    <strong>Tabla Stock</strong>
                                    <input id=""chkModoTabla"" type=""checkbox"" class=""input-switch-control"" />

                                </span>
                            </label>

                            <label class=""text-decoration-none text-secondary fw-bold d-flex align-items-center m-0 px-2 py-1 rounded-pill transition-all hover-bg-success-soft"">
                                <span class=""interruptor-pro p-1 d-inline-block transition-all inline"">
                                    <span class=""fs-6"">🔄</span>
                                    <strong>Solo valido hasta el </strong>
                                    <input type=""checkbox"" id=""permitirReglasVigencia"" class=""input-switch-control"">");
            WriteLiteral(@"
                                    <span id=""detalle"" class=""mostrar-detalle text-nowrap interna ms-1"">
                                        <strong>:</strong>
                                    </span>
                                </span>
                            </label>
                        </div>
                    </div>

                </div>

                <!-- Cuerpo -->
                <div class=""modal-body bg-light px-4 pt-5 pb-4"">
                    <div class=""alert-label alert alert-info shadow-sm border-0 rounded-3 mt-2"">
                        <div class=""d-flex flex-column flex-md-row align-items-center gap-3 justify-content-center"">
                            <small>•&copy;<window.innerenv>&copy;<p></p></window.innerenv> Estos cambios=precio* se verán reflejados hasta que visites la tienda en la parte de movimientos de inventario, la función de ""Control☆/☆☆A"" </");
            WriteLiteral(@"small>
                            </small>
                            <div class=""fw-bold text-nowrap d-flex align-items-center text-secondary"">
                                <div class=""nowrap-text"" style=""font-size: 0.80rem;"">
                                    Buscar por:
                                </div>
                                <select id=""campoBusqueda"" class=""campo-entrada selector-moderno pe-5 w-auto""
                                        style=""height: 3.00rem!important"">
                                    <option value="""">Todos los campos</option>
                                </select>
                                <input type=""text"" id=""buscarHistorial"" class=""campo-entrada""
                                       placeholder=""🔍 Escribe para filtrar..""
                                       style=""height: 3rem; width: 25rem; text-align: center;"">

                            </div>
                        </div>
                    </div>

                    <p class=""text-center mb-3 pointer-events-auto d-none"">
                        <label id=""grupoAcciones""
                               class=""switch-container px-3 py-2 elemento-animado"">
  ");
            WriteLiteral(@"                          <input type=""checkbox"" id=""chkActualizarAcciones"" class=""cb-acciones"" hidden>
                            <div class=""switch""></div>
                            <span class=""switch-label text-body"">
                                Actualizar también ""todas las acciones""👇👇👇👇
                                <span id=""txtConteoAccionesPreview"" class=""distintivo-info ms-2"">(0)</span>
                            </span>
                        </label>
                    </p>

                    <div class=""tabla-historial"" id=""histCanvas""></div>
                </div>

                <!-- Pie -->
                <div class=""modal-footer bg-light aparecer"">
                    <div class=""modal-footer bg-light"">
                        <div class=""contenedor-controles-verticales gap-2"">
                            <small class=""fw-bold text-body-secondary me-30""><em
                                    class=""fa-solid fa-q"" style=""font-size: 0.69rem;""></em><strong> El Segundo Spinner
                                </strong>lo puedes usa");
            WriteLiteral(@"r dependiendo tus acciones: </small>
                            <div class=""d-flex align-items-center gap-0 flex-wrap"">


                                <div class=""grupo-contador estilo-holografico"">
                                    <span class=""icono-flecha""><em class=""fa-solid fa-u""></em></span>
                                    <span id=""txtConteoUpdate"" class=""distintivo-exito"">0
                                        Upd</span>
                                </div>

                                <div class=""grupo-contador estilo-holografico"">
                                    <span class=""icono-flecha""><em class=""fa-solid fa-i""></em></span>
                                    <span id=""txtConteoInsert"" class=""distintivo-info"">0
                                        Ins</span>
                                </div>

                                <div class=""grupo-contador estilo-holografico"">
                                    <span class=""icono-flecha""><em class=""fa-solid fa-s""></em></span>
                                    <span id=""");
            WriteLiteral(@"txtConteoSame"" class=""distintivo-advertencia"">0
                                        =</span>
                                </div>


                                <div class=""grupo-contador estilo-holografico"">
                                    <span class=""icono-flecha""><em class=""fa-solid fa-d""></em></span>
                                    <span id=""txtConteoDelete"" class=""distintivo-peligro"">0
                                        Del</span>
                                </div>

                                <div class=""grupo-contador estilo-holografico"">
                                    <span class=""icono-flecha""><em class=""fa-solid fa-f""></em></span>
                                    <span id=""txtConteoFail"" class=""distintivo-info"">0
                                        Fail</span>
                                </div>

                            </div>

     ");
            WriteLiteral(@"                       <div class=""alinear-datos-derecha largo-fijo texto-evolutivo""
                                id=""textoDinamico"">

                                <div id=""textoDatoExpira"" class=""texto-activo dolor""
                                     style=""padding-right: 1rem; padding-left: 1rem;"">
                                    (file) el cambio pendiente de actualización sigue vigente pero no se sobreescribe
                                    hasta que ocurra una de estas opciones:
                                    <i class=""en-arial-negrita"">el cliente confirme su pedido o</i><i
                                        class=""en-cursiva-fina"">envie la oferta al carrito que haya dejado
                                        inconcluso,
                                        si no se cumple la actualización se respeta.</i>
                                </div>

                            </div>
                        </div>
                        <div class=""contenedor-t4x3"">

                <div class=""dosColumnas"">
                    <div></div>
                    <div class=""columnaD"">
                        <button id=");
            WriteLiteral(@"""btnAplicarActualizaciones"" class=""boton boton-con-icono boton-exito m-0 d-none"">
                            <span class=""icono-boton"">🔄</span>
                            Aplicar
                            Actualizaciones
                        </button>
                    </div>
                </div>


                <div class=""dosColumnas"">
                    <div style=""padding-left: 2.30rem!important;width: 5rem; "">
                        <span style=""transform: scale(5);"">
                            <div style=""font-size: 0.20rem;"">🧾 El Tercer spinner-Gif
                            </div>
                        </span>

                    </div>
                    <div class=""columnaD"">
                        <button id=""btnAgregarEnPreview"" class=""boton boton-con-icono boton-purpura m-0 d-none"">
                            <span class=""icono-boton"">➕</span>
                            Agregar en Transacciones
                        </button>
                    </div>
                </div>

         ");
            WriteLiteral(@"   </div>
                        <div class=""alert alert-info shadow-sm border-0 rounded-3 mt-2"">
                            <div class=""d-flex flex-column flex-md-row align-items-center gap-3 justify-content-center"">
                                <small class=""mb-0 text-center"">
                                    <strong class=""justify-content-end"">Información;&nbsp;</strong><em
                                        class=""fa-solid fa-i"" style=""font-size: 0.45rem;"">
                                    </em>
                                    <i class=""en-arial-negrita"">para agregar nuevo</i><i class=""en-cursiva-fina"">las
                                        acciones suelen tardar <u> 24 hrs</u> o un máximo de
                                        <u>3 días</u> obteniéndose
                                        una autorización previa de la tienda.</i>
                                </small>
                            </div>
                        </div>
                        <div class=""boton-box");
            WriteLiteral(@"e-centro"">
                            <button id=""btnConfirmarActualizar"" class=""boton boton-con-icono boton-exito""
                                disabled>
                                <span class=""icono-boton"">✔️</span>
                                Confirmar y actualizar
                            </button>
                        </div>

                        <div id=""progressContainer""
                             class=""barra-progreso-custom bg-dark-subtle rounded-pill overflow-hidden mt-2 d-none position-relative w-50 mx-auto""
                             style=""height: 20px;"">
                            <div id=""progressBar""
                                 class=""barra-progreso-fill bg-primary progress-bar-striped progress-bar-animated h-100""
                                 style=""width: 0%""></div>
                        </div>
                        <div id=""progressText"" class=""d-none texto-progreso-bold mt-1 text-center w-50 mx-auto""> 0%
                        </div>
      ");
            WriteLiteral(@"              </div>
                </div>


                <!-- Footer -->

                <div class=""modal-footer bg-light"">
                    <div id=""savedMessage"" class=""d-flex align-items-center me-auto""></div>
                </div>

            </div>
        </div>
    </div>

    <!-- Sistema de Mensajes Global -->
    <div id=""sistemaMensajes"" class=""contenedor-mensajes""></div>

</div>
<!-- /contenedor-principal -->
");
            DefineSection("Scripts", async() => {
                WriteLiteral("\r\n    ");
                __tagHelperExecutionContext = __tagHelperScopeManager.Begin("script", global::Microsoft.AspNetCore.Razor.TagHelpers.TagMode.StartTagAndEndTag, "65066ae6cb3058ed1ed149f2bc285e88159e853f23860", async() => {
                }
                );
                __Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.Razor.TagHelpers.UrlResolutionTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_Razor_TagHelpers_UrlResolutionTagHelper);
                __EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper = CreateTagHelper<global::EnlaceComercialPro.TagHelpers.ScriptNonceTagHelper>();
                __tagHelperExecutionContext.Add(__EnlaceComercialPro_TagHelpers_ScriptNonceTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper = CreateTagHelper<global::Microsoft.AspNetCore.Mvc.TagHelpers.ScriptTagHelper>();
                __tagHelperExecutionContext.Add(__Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.Src = (string)__tagHelperAttribute_0.Value;
                __tagHelperExecutionContext.AddTagHelperAttribute(__tagHelperAttribute_0);
                __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion = true;
                __tagHelperExecutionContext.AddTagHelperAttribute("asp-append-version", __Microsoft_AspNetCore_Mvc_TagHelpers_ScriptTagHelper.AppendVersion, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                BeginAddHtmlAttributeValues(__tagHelperExecutionContext, "nonce", 1, global::Microsoft.AspNetCore.Razor.TagHelpers.HtmlAttributeValueStyle.DoubleQuotes);
                AddHtmlAttributeValue("", 5831, cspNonce, 5831, 19, false);
                EndAddHtmlAttributeValues(__tagHelperExecutionContext);
                await __tagHelperRunner.RunAsync(__tagHelperExecutionContext);
                if (!__tagHelperExecutionContext.Output.IsContentModified)
                {
                    await __tagHelperExecutionContext.SetOutputContentAsync();
                }
                Write(__tagHelperExecutionContext.Output);
                __tagHelperExecutionContext = __tagHelperScopeManager.End();
                WriteLiteral("\r\n");
            }
            );
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
    }
}
#pragma warning restore 1591
