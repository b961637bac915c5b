#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_AccesoRemoto), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/AccesoRemoto.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/AccesoRemoto.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_AccesoRemoto : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            ViewData["Title"] = "Acceso Remoto";
            ViewData["MenuActivo"] = "Configuracion";
            Layout = Context.Request.Headers["X-Requested-With"] == "XMLHttpRequest" ? null : "~/Views/Shared/_Layout.cshtml";
            WriteLiteral(@"
<div class=""container-fluid px-3 px-md-4 py-3"">
    <!-- Estado del Servicio -->
    <div class=""row g-3 mb-4"">
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm h-100"" id=""cardEstado"">
                <div class=""card-body text-center py-4"">
                    <div id=""statusIcon"" class=""mb-3"">
                        <div class=""spinner-border text-secondary"" role=""status"" style=""width:3rem;height:3rem;"">
                            <span class=""visually-hidden"">Verificando...</span>
                        </div>
                    </div>
                    <h5 class=""fw-bold mb-1"" id=""statusText"">Verificando...</h5>
                    <p class=""text-muted small mb-0"" id=""statusDetail"">Consultando estado del servicio</p>
                </div>
            </div>
        </div>
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm h-100"">
                <div class=""card-body py-4"">
                    <div class=""d-flex align-items-center mb-2"">
  ");
            WriteLiteral(@"                      <i class=""bi bi-globe2 text-primary fs-4 me-2""></i>
                        <span class=""fw-bold"">URL de Acceso</span>
                    </div>
                    <p class=""mb-1"" id=""urlAcceso"">
                        <span class=""text-muted small"">Sin configurar</span>
                    </p>
                    <button class=""btn btn-sm btn-outline-primary mt-1 d-none"" id=""btnCopiarUrl"" onclick=""copiarUrl()"">
                        <i class=""bi bi-clipboard""></i> Copiar URL
                    </button>
                </div>
            </div>
        </div>
        <div class=""col-md-4"">
            <div class=""card border-0 shadow-sm h-100"">
                <div class=""card-body py-4"">
                    <div class=""d-flex align-items-center mb-2"">
                        <i class=""bi bi-shield-check text-success fs-4 me-2""></i>
                        <span class=""fw-bold"">Seguridad</span>
                    </div>
                    <ul class=""list-unstyled mb-0 small"">
 ");
            WriteLiteral(@"                       <li><i class=""bi bi-check-circle text-success""></i> Cifrado TLS end-to-end</li>
                        <li><i class=""bi bi-check-circle text-success""></i> Sin puertos abiertos</li>
                        <li><i class=""bi bi-check-circle text-success""></i> Protección DDoS</li>
                        <li><i class=""bi bi-check-circle text-success""></i> WAF incluido</li>
                    </ul>
                </div>
            </div>
        </div>
    </div>

    <!-- Panel de Configuración -->
    <div class=""row g-3"">
        <div class=""col-lg-7"">
            <div class=""card border-0 shadow-sm"">
                <div class=""card-header bg-transparent border-bottom d-flex align-items-center"">
                    <i class=""bi bi-gear-fill text-info me-2""></i>
                    <span class=""fw-bold"">Configuración del Túnel</span>
                    <button class=""btn btn-outline-secondary btn-sm ms-auto"" onclick=""verificarEstado()"">
                        <i class=""bi bi-arrow-c");
            WriteLiteral(@"lockwise""></i> Actualizar Estado
                    </button>
                </div>
                <div class=""card-body"">
                    <!-- Token Input -->
                    <div class=""mb-3"">
                        <label class=""form-label fw-semibold"">Token de Cloudflare Tunnel</label>
                        <div class=""input-group"">
                            <span class=""input-group-text bg-dark border-secondary""><i class=""bi bi-key text-warning""></i></span>
                            <input type=""password"" class=""form-control bg-dark text-light border-secondary"" id=""inputToken"" 
                                   placeholder=""Pega aquí tu token (eyJhIjoiN...)"" autocomplete=""off"">
                            <button class=""btn btn-outline-secondary"" type=""button"" id=""btnToggleToken"" onclick=""toggleToken()"">
                                <i class=""bi bi-eye""></i>
                            </button>
                        </div>
                        <div class=""form-text text-muted""");
            WriteLiteral(@">El token se genera en tu cuenta de Cloudflare. <a href=""javascript:void(0)"" onclick=""mostrarTutorial()"" class=""text-info"">¿Cómo obtenerlo?</a></div>
                    </div>

                    <!-- Acciones -->
                    <div class=""d-flex gap-2 flex-wrap"">
                        <button class=""btn btn-primary"" id=""btnInstalar"" onclick=""instalarTunnel()"">
                            <i class=""bi bi-cloud-arrow-up""></i> Activar Acceso Remoto
                        </button>
                        <button class=""btn btn-outline-danger d-none"" id=""btnDesinstalar"" onclick=""desinstalarTunnel()"">
                            <i class=""bi bi-cloud-slash""></i> Desactivar
                        </button>
                        <button class=""btn btn-outline-warning d-none"" id=""btnReiniciar"" onclick=""reiniciarTunnel()"">
                            <i class=""bi bi-arrow-repeat""></i> Reiniciar Servicio
                        </button>
                    </div>

                    <!-- Log output -->");
            WriteLiteral(@"
                    <div class=""mt-3 d-none"" id=""logPanel"">
                        <label class=""form-label small fw-semibold text-muted"">Registro de operación</label>
                        <pre class=""bg-black text-success p-3 rounded small"" id=""logOutput"" style=""max-height: 200px; overflow-y: auto; font-family: 'Cascadia Code', 'Consolas', monospace; font-size: 0.78rem;""></pre>
                    </div>
                </div>
            </div>
        </div>

        <!-- Tutorial -->
        <div class=""col-lg-5"">
            <div class=""card border-0 shadow-sm"" id=""panelTutorial"">
                <div class=""card-header bg-transparent border-bottom d-flex align-items-center"">
                    <i class=""bi bi-book text-warning me-2""></i>
                    <span class=""fw-bold"">Tutorial: Obtener tu Token</span>
                </div>
                <div class=""card-body p-0"">
                    <div class=""accordion accordion-flush"" id=""accordionTutorial"">
                        <!-- Paso 1 --");
            WriteLiteral(@">
                        <div class=""accordion-item border-0"">
                            <h2 class=""accordion-header"">
                                <button class=""accordion-button collapsed bg-transparent text-light"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#tutPaso1"">
                                    <span class=""badge bg-info me-2"">1</span> Crear cuenta en Cloudflare
                                </button>
                            </h2>
                            <div id=""tutPaso1"" class=""accordion-collapse collapse"" data-bs-parent=""#accordionTutorial"">
                                <div class=""accordion-body small"">
                                    <ol class=""mb-0"">
                                        <li>Ir a <a href=""https://dash.cloudflare.com/sign-up"" target=""_blank"" class=""text-info"">dash.cloudflare.com/sign-up</a></li>
                                        <li>Crear una cuenta con tu correo empresarial</li>
                                        <li>Verificar");
            WriteLiteral(@" tu email</li>
                                    </ol>
                                    <div class=""alert alert-info mt-2 mb-0 py-1 px-2 small""><i class=""bi bi-info-circle""></i> La cuenta es 100% gratuita.</div>
                                </div>
                            </div>
                        </div>

                        <!-- Paso 2 -->
                        <div class=""accordion-item border-0"">
                            <h2 class=""accordion-header"">
                                <button class=""accordion-button collapsed bg-transparent text-light"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#tutPaso2"">
                                    <span class=""badge bg-info me-2"">2</span> Registrar un dominio
                                </button>
                            </h2>
                            <div id=""tutPaso2"" class=""accordion-collapse collapse"" data-bs-parent=""#accordionTutorial"">
                                <div class=""accordion-body small"">
          ");
            WriteLiteral(@"                          <ol class=""mb-0"">
                                        <li>En el dashboard, ir a <strong>Domain Registration → Register</strong></li>
                                        <li>Buscar tu dominio (ej: <code>tuempresa.com</code>)</li>
                                        <li>Comprar (~$10 USD/año, precio de costo)</li>
                                    </ol>
                                    <div class=""alert alert-warning mt-2 mb-0 py-1 px-2 small""><i class=""bi bi-lightbulb""></i> Si ya tienes dominio, solo necesitas apuntar los nameservers a Cloudflare.</div>
                                </div>
                            </div>
                        </div>

                        <!-- Paso 3 -->
                        <div class=""accordion-item border-0"">
                            <h2 class=""accordion-header"">
                                <button class=""accordion-button collapsed bg-transparent text-light"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=");
            WriteLiteral(@"""#tutPaso3"">
                                    <span class=""badge bg-info me-2"">3</span> Crear el Túnel
                                </button>
                            </h2>
                            <div id=""tutPaso3"" class=""accordion-collapse collapse"" data-bs-parent=""#accordionTutorial"">
                                <div class=""accordion-body small"">
                                    <ol class=""mb-0"">
                                        <li>Ir a <strong>Zero Trust</strong> (menú izquierdo)</li>
                                        <li>Navegar a <strong>Networks → Tunnels</strong></li>
                                        <li>Clic en <strong>Create a tunnel</strong></li>
                                        <li>Seleccionar <strong>Cloudflared</strong></li>
                                        <li>Nombrar el túnel (ej: ""enlace-comercial"")</li>
                                    </ol>
                                </div>
                            </div>
                    ");
            WriteLiteral(@"    </div>

                        <!-- Paso 4 -->
                        <div class=""accordion-item border-0"">
                            <h2 class=""accordion-header"">
                                <button class=""accordion-button collapsed bg-transparent text-light"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#tutPaso4"">
                                    <span class=""badge bg-info me-2"">4</span> Configurar ruta pública
                                </button>
                            </h2>
                            <div id=""tutPaso4"" class=""accordion-collapse collapse"" data-bs-parent=""#accordionTutorial"">
                                <div class=""accordion-body small"">
                                    <ol class=""mb-0"">
                                        <li>En la sección <strong>Public Hostname</strong>, agregar:
                                            <ul>
                                                <li><strong>Subdomain:</strong> <code>ecp</code> (o el que prefier");
            WriteLiteral(@"as)</li>
                                                <li><strong>Domain:</strong> seleccionar tu dominio</li>
                                                <li><strong>Type:</strong> <code>HTTP</code></li>
                                                <li><strong>URL:</strong> <code>localhost:7279</code></li>
                                            </ul>
                                        </li>
                                        <li>Guardar</li>
                                    </ol>
                                </div>
                            </div>
                        </div>

                        <!-- Paso 5 -->
                        <div class=""accordion-item border-0"">
                            <h2 class=""accordion-header"">
                                <button class=""accordion-button collapsed bg-transparent text-light"" type=""button"" data-bs-toggle=""collapse"" data-bs-target=""#tutPaso5"">
                                    <span class=""badge bg-success me-2"">5</");
            WriteLiteral(@"span> Copiar el Token
                                </button>
                            </h2>
                            <div id=""tutPaso5"" class=""accordion-collapse collapse"" data-bs-parent=""#accordionTutorial"">
                                <div class=""accordion-body small"">
                                    <ol class=""mb-0"">
                                        <li>Cloudflare mostrará un comando como:<br>
                                            <code class=""text-warning"">cloudflared service install eyJhIjoiNGU...</code>
                                        </li>
                                        <li>Copia <strong>solo el token</strong> (la parte que empieza con <code>eyJ</code>)</li>
                                        <li>Pégalo aquí en el campo ""Token"" y presiona <strong>Activar</strong></li>
                                    </ol>
                                    <div class=""alert alert-success mt-2 mb-0 py-1 px-2 small""><i class=""bi bi-check-circle""></i> ¡Eso es todo! ");
            WriteLiteral(@"El sistema hace el resto automáticamente.</div>
                                </div>
                            </div>
                        </div>
                    </div>
                </div>
            </div>
        </div>
    </div>
</div>

<script>
    // Script inline — NO en ");
            WriteLiteral(@"@section Scripts para que funcione con lazy-load
    // desde configuracion.cshtml (fetch+DOMParser no alcanza ");
            WriteLiteral(@"@section Scripts)

    if (typeof window._accesoRemotoLoaded === 'undefined') {
        window._accesoRemotoLoaded = true;

        // ============ Estado ============
        window.verificarEstado = async function() {
            var statusIcon = document.getElementById('statusIcon');
            var statusText = document.getElementById('statusText');
            var statusDetail = document.getElementById('statusDetail');
            if (statusIcon) statusIcon.innerHTML = '<div class=""spinner-border text-secondary"" style=""width:3rem;height:3rem;""><span class=""visually-hidden"">...</span></div>';
            if (statusText) statusText.textContent = 'Verificando...';
            if (statusDetail) statusDetail.textContent = 'Consultando estado del servicio';

            try {
                const res = await fetch('/api/EnlaceComercialPro/acceso-remoto/estado');
                const data = await res.json();

                const card = document.getElementById('cardEstado');

                if (data.instala");
            WriteLiteral(@"do && data.corriendo) {
                    if (statusIcon) statusIcon.innerHTML = '<i class=""bi bi-cloud-check-fill text-success"" style=""font-size:3rem;""></i>';
                    if (statusText) { statusText.textContent = 'Conectado'; statusText.className = 'fw-bold mb-1 text-success'; }
                    if (statusDetail) statusDetail.textContent = 'Servicio activo — versión ' + (data.version || 'N/A');
                    if (card) card.style.borderLeft = '4px solid #198754';

                    var btnInst = document.getElementById('btnInstalar');
                    var btnDesinst = document.getElementById('btnDesinstalar');
                    var btnReinicio = document.getElementById('btnReiniciar');
                    if (btnInst) btnInst.classList.add('d-none');
                    if (btnDesinst) btnDesinst.classList.remove('d-none');
                    if (btnReinicio) btnReinicio.classList.remove('d-none');

                    if (data.url) {
                        var urlEl = document.ge");
            WriteLiteral(@"tElementById('urlAcceso');
                        if (urlEl) urlEl.innerHTML = '<a href=""' + data.url + '"" target=""_blank"" class=""text-info fw-bold"">' + data.url + '</a>';
                        var btnCopiar = document.getElementById('btnCopiarUrl');
                        if (btnCopiar) btnCopiar.classList.remove('d-none');
                    }
                } else if (data.instalado && !data.corriendo) {
                    if (statusIcon) statusIcon.innerHTML = '<i class=""bi bi-cloud-minus-fill text-warning"" style=""font-size:3rem;""></i>';
                    if (statusText) { statusText.textContent = 'Detenido'; statusText.className = 'fw-bold mb-1 text-warning'; }
                    if (statusDetail) statusDetail.textContent = 'El servicio está instalado pero no está corriendo.';
                    if (card) card.style.borderLeft = '4px solid #ffc107';

                    var btnInst2 = document.getElementById('btnInstalar');
                    var btnDesinst2 = document.getElementById('btnDesi");
            WriteLiteral(@"nstalar');
                    var btnReinicio2 = document.getElementById('btnReiniciar');
                    if (btnInst2) btnInst2.classList.add('d-none');
                    if (btnDesinst2) btnDesinst2.classList.remove('d-none');
                    if (btnReinicio2) btnReinicio2.classList.remove('d-none');
                } else {
                    if (statusIcon) statusIcon.innerHTML = '<i class=""bi bi-cloud-slash text-secondary"" style=""font-size:3rem;""></i>';
                    if (statusText) { statusText.textContent = 'No configurado'; statusText.className = 'fw-bold mb-1 text-secondary'; }
                    if (statusDetail) statusDetail.textContent = 'Pega tu token de Cloudflare para activar.';
                    if (card) card.style.borderLeft = '4px solid #6c757d';

                    var btnInst3 = document.getElementById('btnInstalar');
                    var btnDesinst3 = document.getElementById('btnDesinstalar');
                    var btnReinicio3 = document.getElementById('btnRei");
            WriteLiteral(@"niciar');
                    if (btnInst3) btnInst3.classList.remove('d-none');
                    if (btnDesinst3) btnDesinst3.classList.add('d-none');
                    if (btnReinicio3) btnReinicio3.classList.add('d-none');
                }
            } catch (e) {
                if (statusIcon) statusIcon.innerHTML = '<i class=""bi bi-exclamation-triangle text-danger"" style=""font-size:3rem;""></i>';
                if (statusText) statusText.textContent = 'Error';
                if (statusDetail) statusDetail.textContent = 'No se pudo verificar el estado.';
            }
        };

        // ============ Instalar ============
        window.instalarTunnel = async function() {
            var tokenEl = document.getElementById('inputToken');
            var token = tokenEl ? tokenEl.value.trim() : '';
            if (!token) {
                if (typeof Swal !== 'undefined') Swal.fire('Token requerido', 'Pega el token de Cloudflare para continuar.', 'warning');
                return;
            }
");
            WriteLiteral(@"
            if (!token.startsWith('eyJ')) {
                if (typeof Swal !== 'undefined') Swal.fire('Token inválido', 'El token debe empezar con ""eyJ"". Verifica que copiaste correctamente.', 'error');
                return;
            }

            var confirmResult = typeof Swal !== 'undefined' ? await Swal.fire({
                title: 'Activar Acceso Remoto',
                html: 'Se instalará y configurará el servicio de túnel seguro.<br><br><small class=""text-muted"">Esto permitirá acceder a Enlace Comercial desde internet de forma segura.</small>',
                icon: 'question',
                showCancelButton: true,
                confirmButtonText: '<i class=""bi bi-cloud-arrow-up""></i> Activar',
                cancelButtonText: 'Cancelar',
                confirmButtonColor: '#0d6efd'
            }) : { isConfirmed: true };

            if (!confirmResult.isConfirmed) return;

            agregarLog('Iniciando instalación del túnel...');
            agregarLog('Verificando componentes...'");
            WriteLiteral(@");
            var logPanel = document.getElementById('logPanel');
            if (logPanel) logPanel.classList.remove('d-none');
            var btnInst = document.getElementById('btnInstalar');
            if (btnInst) { btnInst.disabled = true; btnInst.innerHTML = '<span class=""spinner-border spinner-border-sm me-1""></span> Configurando...'; }

            try {
                agregarLog('Conectando con el servidor (si cloudflared no existe, se descargará automáticamente ~63MB)...');
                const res = await fetch('/api/EnlaceComercialPro/acceso-remoto/instalar', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ token: token })
                });
                const data = await res.json();

                if (data.success) {
                    agregarLog('✅ ' + (data.mensaje || 'Túnel instalado correctamente.'));
                    if (typeof Swal !== 'undefined') Swal.fire('¡Activado!', dat");
            WriteLiteral(@"a.mensaje || 'El acceso remoto está activo.', 'success');
                    if (tokenEl) tokenEl.value = '';
                    verificarEstado();
                } else {
                    agregarLog('❌ Error: ' + (data.error || 'Error desconocido'));
                    if (typeof Swal !== 'undefined') Swal.fire('Error', data.error || 'No se pudo instalar el túnel.', 'error');
                }
            } catch (e) {
                agregarLog('❌ Error de conexión: ' + e.message);
                if (typeof Swal !== 'undefined') Swal.fire('Error', 'No se pudo conectar con el servidor.', 'error');
            }

            if (btnInst) { btnInst.disabled = false; btnInst.innerHTML = '<i class=""bi bi-cloud-arrow-up""></i> Activar Acceso Remoto'; }
        };

        // ============ Desinstalar ============
        window.desinstalarTunnel = async function() {
            var confirmResult = typeof Swal !== 'undefined' ? await Swal.fire({
                title: 'Desactivar Acceso Remoto',
            ");
            WriteLiteral(@"    html: 'Se detendrá y desinstalará el servicio de túnel.<br><br><span class=""text-warning""><i class=""bi bi-exclamation-triangle""></i> El acceso remoto dejará de funcionar inmediatamente.</span>',
                icon: 'warning',
                showCancelButton: true,
                confirmButtonText: 'Desactivar',
                cancelButtonText: 'Cancelar',
                confirmButtonColor: '#dc3545'
            }) : { isConfirmed: true };

            if (!confirmResult.isConfirmed) return;

            agregarLog('Desinstalando túnel...');
            var logPanel = document.getElementById('logPanel');
            if (logPanel) logPanel.classList.remove('d-none');

            try {
                const res = await fetch('/api/EnlaceComercialPro/acceso-remoto/desinstalar', { method: 'POST' });
                const data = await res.json();

                if (data.success) {
                    agregarLog('✅ Túnel desinstalado.');
                    if (typeof Swal !== 'undefined') Swal.fire('De");
            WriteLiteral(@"sactivado', 'El acceso remoto ha sido desactivado.', 'info');
                    verificarEstado();
                } else {
                    agregarLog('❌ Error: ' + (data.error || ''));
                    if (typeof Swal !== 'undefined') Swal.fire('Error', data.error || 'No se pudo desinstalar.', 'error');
                }
            } catch (e) {
                agregarLog('❌ ' + e.message);
            }
        };

        // ============ Reiniciar ============
        window.reiniciarTunnel = async function() {
            agregarLog('Reiniciando servicio...');
            var logPanel = document.getElementById('logPanel');
            if (logPanel) logPanel.classList.remove('d-none');
            try {
                const res = await fetch('/api/EnlaceComercialPro/acceso-remoto/reiniciar', { method: 'POST' });
                const data = await res.json();
                agregarLog(data.success ? '✅ Servicio reiniciado.' : '❌ ' + (data.error || 'Error'));
                setTimeout(verificarE");
            WriteLiteral(@"stado, 2000);
            } catch (e) {
                agregarLog('❌ ' + e.message);
            }
        };

        // ============ Utilidades ============
        window.agregarLog = function(msg) {
            var log = document.getElementById('logOutput');
            if (!log) return;
            var ts = new Date().toLocaleTimeString();
            log.textContent += '[' + ts + '] ' + msg + '\n';
            log.scrollTop = log.scrollHeight;
        };

        window.toggleToken = function() {
            var input = document.getElementById('inputToken');
            var btn = document.getElementById('btnToggleToken');
            if (!input || !btn) return;
            if (input.type === 'password') {
                input.type = 'text';
                btn.innerHTML = '<i class=""bi bi-eye-slash""></i>';
            } else {
                input.type = 'password';
                btn.innerHTML = '<i class=""bi bi-eye""></i>';
            }
        };

        window.copiarUrl = function() {
         ");
            WriteLiteral(@"   var urlEl = document.getElementById('urlAcceso');
            var a = urlEl ? urlEl.querySelector('a') : null;
            var url = a ? a.href : '';
            if (url) {
                navigator.clipboard.writeText(url);
                if (typeof Swal !== 'undefined') Swal.fire({ toast: true, position: 'top-end', icon: 'success', title: 'URL copiada', showConfirmButton: false, timer: 1500 });
            }
        };

        window.mostrarTutorial = function() {
            var paso1 = document.getElementById('tutPaso1');
            if (paso1) paso1.classList.add('show');
        };
    }

    // Auto-ejecutar: funciona tanto en carga directa como lazy-load
    if (document.readyState === 'loading') {
        document.addEventListener('DOMContentLoaded', function() { verificarEstado(); });
    } else {
        setTimeout(function() { verificarEstado(); }, 150);
    }
</script>
");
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
