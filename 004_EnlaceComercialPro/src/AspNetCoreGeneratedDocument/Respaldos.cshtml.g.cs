#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_Respaldos), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/Respaldos.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using global::System;
    using global::System.Collections.Generic;
    using global::System.Linq;
    using global::System.Threading.Tasks;
    using global::Microsoft.AspNetCore.Mvc;
    using global::Microsoft.AspNetCore.Mvc.Rendering;
    using global::Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
    #line 1 "Views/EnlaceComercialPro/Respaldos.cshtml"

#line default
#line hidden
    #nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/Respaldos.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_Respaldos : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "Views/EnlaceComercialPro/Respaldos.cshtml"
  
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Motor de Respaldos";
    ViewData["Subtitle"] = "Configura y gestiona las políticas de copias de seguridad de la base de datos.";
    ViewData["MenuActivo"] = "Respaldos";

#line default
#line hidden
#nullable disable

            WriteLiteral(@"
<style>
    .form-switch .form-check-input {
        width: 2.5em;
        height: 1.25em;
        cursor: pointer;
    }
    .form-switch .form-check-label {
        cursor: pointer;
        font-weight: 500;
        margin-top: 2px;
        margin-left: 10px;
    }
    .card { transition: all 0.3s ease; }
    .card:hover { transform: translateY(-3px); }
</style>

<div class=""container-fluid p-0"">
    <div id=""contenidoSistema"">

        <!-- RESPALDOS AUTOMÁTICOS -->
        <div class=""row g-4 mb-4"">
            <div class=""col-12"">
                <div class=""premium-card border-0 border-start border-success border-4 shadow-sm"">
                    <div class=""card-body py-4"">
                        <div class=""d-flex flex-wrap justify-content-between align-items-center mb-3 gap-2"">
                            <h5 class=""fw-bold text-dark m-0 d-flex align-items-center"">
                                <i class=""bi bi-shield-check text-success fs-3 me-3""></i>
                                <div>
                                    Configuración de Volcado SQL (Multi-Empresa)
                                    <br>
                                    <span id=""badgeBackupStatus"" class=""badge bg-secondary small mt-1"">Estado Desconocido</span>
                                </div>
                            </h5>
                            <div>
                                <button class=""btn btn-outline-secondary px-3 fw-bold shadow-sm me-2"" onclick=""forzarRespaldoManual()"">
                                    <i class=""bi bi-play-circle-fill me-1""></i>Forzar Respaldo Secuencial
                                </button>
                                <button class=""btn btn-success px-4 fw-bold shadow-sm"" onclick=""guardarBackupSettings()"">
                                    <i class=""bi bi-cloud-arrow-up-fill me-2""></i>Guardar Ajustes
                                </button>
                            </div>
                        </div>
                        <p class=""small text-muted mb-4"">
                            Configura un clonador nocturno con <strong>COMPRESIÓN NATIVA ACTIVADA</strong>. Extraerá las bases de datos seleccionadas de forma secuencial.
                        </p>
                        
                        <div class=""row g-3 bg-light rounded p-3 align-items-start"">
                            <div class=""col-md-3"">
                                <label class=""form-label small fw-bold text-uppercase text-dark"">Servicio Activo</label>
                                <div class=""form-check form-switch fs-5 mb-3"">
                                    <input class=""form-check-input border-success"" type=""checkbox"" id=""chkBackupEnabled"">
                                </div>
                                <label class=""form-label small fw-bold text-uppercase text-dark"">Horario de Disparo</label>
                                <input type=""time"" class=""form-control fw-bold mb-3"" id=""txtBackupTime"">
                                <label class=""form-label small fw-bold text-uppercase text-dark"">Límite Archivos</label>
                                <input type=""number"" class=""form-control fw-bold text-center"" id=""txtBackupRetention"" min=""2"" placeholder=""Ej. 3"">
                            </div>
                            <div class=""col-md-5"">
                                <label class=""form-label small fw-bold text-uppercase text-dark"">Ruta de Destino (Local en el Servidor)</label>
                                <input type=""text"" class=""form-control fw-bold mb-3"" id=""txtBackupPath"" placeholder=""Ej. C:\Compac\Respaldos\"">
                                
                                <label class=""form-label small fw-bold text-uppercase text-dark"">
                                    <i class=""bi bi-building me-1""></i>Empresas a Respaldar
                                </label>
                                <div class=""border rounded p-2 bg-white"" style=""max-height: 180px; overflow-y: auto;"" id=""divEmpresasChecklist"">
                                    <div class=""text-muted small text-center py-2"">Cargando empresas...</div>
                                </div>
                                <div class=""mt-2 text-end"">
                                    <button class=""btn btn-sm btn-outline-secondary"" onclick=""marcarTodasDbs(true)"">Todas</button>
                                    <button class=""btn btn-sm btn-outline-secondary"" onclick=""marcarTodasDbs(false)"">Ninguna</button>
                                </div>
                            </div>
                            <div class=""col-md-4"">
                                <div class=""alert alert-info py-2 px-3 small border-0 shadow-sm"" role=""alert"">
                                    <strong><i class=""bi bi-info-circle-fill me-1""></i>Sobre la Descarga Segura:</strong><br>
                                    Los archivos <code>.bak</code> ahora utilizan compresión SQL, reduciendo su tamaño en un 85%. Puedes descargarlos directamente usando el botón inferior, pero por seguridad, la descarga <strong>quedará estrictamente registrada</strong> en la bitácora de auditoría.
                                </div>
                            </div>
                        </div>

                        <hr class=""mt-4 mb-3"">
                        <div class=""row"">
                            <div class=""col-md-6 border-end border-light-subtle"">
                                <h6 class=""fw-bold text-dark mb-3""><i class=""bi bi-clock-history me-2""></i>Historial de Eventos y Descargas</h6>
                                <div class=""table-responsive"">
                                    <table class=""table table-sm table-hover mb-0"">
                                        <tbody id=""tbodyBackupHistory"" class=""small"">
                                            <tr><td class=""text-muted text-center py-2"">Cargando historial...</td></tr>
                                        </tbody>
                                    </table>
                                </div>
                            </div>
                            <div class=""col-md-6"">
                                <h6 class=""fw-bold text-success mb-3""><i class=""bi bi-cloud-check-fill me-2""></i>Archivos Físicos Listos (Server)</h6>
                                <div class=""table-responsive"">
                                    <table class=""table table-sm table-hover mb-0"">
                                        <thead class=""table-light""><tr><th>Archivo</th><th>Creación</th><th>Peso</th><th>Acción</th></tr></thead>
                                        <tbody id=""tbodyBackupFiles"" class=""small"">
                                            <tr><td colspan=""4"" class=""text-muted text-center py-2"">Cargando escáner de disco...</td></tr>
                                        </tbody>
                                    </table>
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
    if (typeof window._respaldosLoaded === 'undefined') {
        window._respaldosLoaded = true;

        window.escaparHtml = function(valor) {
            return String(valor)
                .replace(/&/g, '&amp;')
                .replace(/</g, '&lt;')
                .replace(/>/g, '&gt;')
                .replace(/""/g, '&quot;')
                .replace(/'/g, '&#39;');
        };

        window.descargarArchivoBak = function(fileName) {
            if (typeof Swal !== 'undefined') {
                Swal.fire({
                    title: 'Descarga Segura',
                    text: 'Esta acción quedará registrada en la bitácora de auditoría. ¿Continuar?',
                    icon: 'warning',
                    showCancelButton: true,
                    confirmButtonText: 'Sí, descargar',
                    cancelButtonText: 'Cancelar'
                }).then((result) => {
                    if (result.isConfirmed) {
                        window.location.href = '/api/configuracion/descargar-respaldo?archivo=' + encodeURIComponent(fileName);
                    }
                });
            } else {
                if (confirm('Esta acción quedará registrada. ¿Descargar?')) {
                    window.location.href = '/api/configuracion/descargar-respaldo?archivo=' + encodeURIComponent(fileName);
                }
            }
        };

        window.cargarEmpresasChecklist = async function(allowedDbsJson) {
            try {
                var res = await fetch('/api/system/empresas');
                if (res.ok) {
                    var data = await res.json();
                    var list = data.empresas || data; // Por si devuelve un array directo

                    var container = document.getElementById('divEmpresasChecklist');
                    if (!container) return;

                    var allowed = [];
                    try { allowed = JSON.parse(allowedDbsJson || '[]'); } catch(e){}

                    // [2026-05-13] Filtrar duplicados localhost — el discovery devuelve la misma
                    // empresa por su dataSource de red (192.168.x.x) y por localhost. Aquí solo
                    // queremos respaldar UNA vez cada BD.
                    var filtradas = (list || []).filter(function(emp) {
                        var ds = (emp.dataSource || '').toLowerCase().trim();
                        if (!ds) return true; // sin dataSource → conservar
                        return !ds.includes('localhost')
                            && !ds.includes('127.0.0.1')
                            && !ds.startsWith('(local')
                            && ds !== '.';
                    });

                    // Dedup adicional por dbName (defensivo)
                    var vistos = {};
                    var unicas = filtradas.filter(function(emp) {
                        var key = (emp.dbName || '').toLowerCase();
                        if (vistos[key]) return false;
                        vistos[key] = true;
                        return true;
                    });

                    var html = '';
                    unicas.forEach(function(emp) {
                        var isChecked = allowed.length === 0 || allowed.includes(emp.dbName) ? 'checked' : '';
                        var dbName = escaparHtml(emp.dbName);
                        html += '<div class=""form-check"">' +
                                '<input class=""form-check-input chk-empresa-db"" type=""checkbox"" value=""' + dbName + '"" id=""chkDb_' + dbName + '"" ' + isChecked + '>' +
                                '<label class=""form-check-label small"" for=""chkDb_' + dbName + '"">' + escaparHtml(emp.displayName) + ' <span class=""text-muted"">(' + dbName + ')</span></label>' +
                                '</div>';
                    });
                    container.innerHTML = html || '<div class=""text-muted small text-center py-2"">No se detectaron empresas.</div>';
                }
            } catch(e) { console.warn(e); }
        };

        window.marcarTodasDbs = function(estado) {
            document.querySelectorAll('.chk-empresa-db').forEach(c => c.checked = estado);
        };

        window.cargarBackupSettings = async function() {
            try {
                var res = await fetch('/api/configuracion/backup-settings');
                if (res.ok) {
                    var data = await res.json();
                    var primeraCarga = !window._empresasCargadas;
                    var chk = document.getElementById('chkBackupEnabled');
                    if (chk && primeraCarga) chk.checked = data.enabled;
                    var txtTime = document.getElementById('txtBackupTime');
                    if (txtTime && primeraCarga) txtTime.value = data.time;
                    var txtPath = document.getElementById('txtBackupPath');
                    if (txtPath && primeraCarga) txtPath.value = data.path;
                    var txtRet = document.getElementById('txtBackupRetention');
                    if (txtRet && primeraCarga) txtRet.value = data.retention || 4;

                    var badge = document.getElementById('badgeBackupStatus');
                    if (badge) {
                        if (data.isBackingUp) {
                            badge.className = 'badge bg-warning text-dark ms-2 small placeholder-glow mt-1 p-2';
                            badge.innerHTML = '<span class=""spinner-border spinner-border-sm me-1""></span> Respaldando Ahora...';
                        } else if (data.lastBackupFailed) {
                            badge.className = 'badge bg-danger ms-2 small mt-1 p-2';
                            badge.innerText = data.lastBackupStatus || 'Error en respaldo';
                        } else if (data.enabled) {
                            badge.className = 'badge bg-success ms-2 small mt-1 p-2';
                            badge.innerText = data.lastBackupStatus || 'Servicio Vigía Activo';
                        } else {
                            badge.className = 'badge bg-secondary ms-2 small mt-1 p-2';
                            badge.innerText = 'Apagado';
                        }
                    }

                    // Cargar checklist solo la primera vez para no perder cambios del usuario
                    if (!window._empresasCargadas) {
                        window._empresasCargadas = true;
                        cargarEmpresasChecklist(data.allowedDbs);
                    }
                }
            } catch(e) { console.warn(e); }
        };

        window.forzarRespaldoManual = async function() {
            if (typeof Swal !== 'undefined') {
                Swal.fire({
                    title: 'Iniciando volcado secuencial...',
                    text: 'El motor SQL está generando la copia bit a bit comprimida de todas las empresas. Esto puede tomar varios segundos.',
                    allowOutsideClick: false,
                    didOpen: function() { Swal.showLoading(); }
                });
            }

            try {
                var res = await fetch('/api/configuracion/force-backup', { method: 'POST' });
                var data = await res.json();
                
                if (res.ok) {
                    if (typeof Swal !== 'undefined') Swal.fire('Respaldo Invocado', data.mensaje, 'success');
                    cargarBackupSettings();
                } else {
                    if (typeof Swal !== 'undefined') Swal.fire('Atención', data.mensaje || 'Error al forzar el respaldo.', 'warning');
                }
            } catch(e) {
                if (typeof Swal !== 'undefined') Swal.fire('Error', 'No se pudo comunicar con el servidor.', 'error');
            }
        };

        window.cargarBackupHistory = async function() {
            try {
                var res = await fetch('/api/configuracion/backup-history');
                var logs = await res.json();
                var tbody = document.getElementById('tbodyBackupHistory');
                if (!tbody) return;
                if(logs.length === 0) {
                    tbody.innerHTML = '<tr><td class=""text-muted text-center py-2"">Sin respaldos ni descargas recientes.</td></tr>';
                    return;
                }
                
                var html = '';
                logs.forEach(function(log) {
                    var isError = log.Detalle && log.Detalle.includes('Fallo');
                    var isDescarga = log.Detalle && log.Detalle.includes('Descargó');
                    var icon = isError ? '<i class=""bi bi-x-circle text-danger me-2""></i>' : 
                               isDescarga ? '<i class=""bi bi-download text-primary me-2""></i>' :
                               '<i class=""bi bi-check-circle-fill text-success me-2""></i>';
                    html += '<tr>'
                        + '<td style=""width: 130px;"" class=""fw-bold text-muted"">' + escaparHtml(log.Fecha) + '</td>'
                        + '<td>' + icon + ' ' + escaparHtml(log.Detalle) + '</td>'
                        + '</tr>';
                });
                tbody.innerHTML = html;
            } catch(e) { }
        };

        window.cargarBackupFiles = async function() {
            try {
                var res = await fetch('/api/configuracion/backup-files');
                var files = await res.json();
                var tbody = document.getElementById('tbodyBackupFiles');
                if (!tbody) return;
                if(files.length === 0) {
                    tbody.innerHTML = '<tr><td colspan=""4"" class=""text-muted text-center py-2"">No se encontraron respaldos recientes.</td></tr>';
                    return;
                }
                
                var html = '';
                files.forEach(function(f) {
                    html += '<tr>'
                        + '<td class=""text-dark text-truncate"" style=""max-width:200px;"" title=""' + escaparHtml(f.nombre) + '"">' + escaparHtml(f.nombre) + '</td>'
                        + '<td class=""text-muted"">' + escaparHtml(f.fecha) + '</td>'
                        + '<td><span class=""badge bg-secondary"">' + escaparHtml(f.sizeMb) + ' MB</span></td>'
                        + '<td><button class=""btn btn-sm btn-outline-primary py-0"" data-archivo=""' + escaparHtml(f.nombre) + '"" onclick=""descargarArchivoBak(this.dataset.archivo)""><i class=""bi bi-download""></i></button></td>'
                        + '</tr>';
                });
                tbody.innerHTML = html;
            } catch(e) { }
        };

        window.guardarBackupSettings = async function() {
            var chk = document.getElementById('chkBackupEnabled');
            var enabled = chk ? chk.checked : false;
            var txtTime = document.getElementById('txtBackupTime');
            var time = txtTime ? txtTime.value : '';
            var txtPath = document.getElementById('txtBackupPath');
            var path = txtPath ? txtPath.value : '';
            var txtRet = document.getElementById('txtBackupRetention');
            var retention = txtRet ? parseInt(txtRet.value) : 4;

            var allowedDbs = [];
            document.querySelectorAll('.chk-empresa-db:checked').forEach(c => allowedDbs.push(c.value));

            if (isNaN(retention) || retention < 2) {
                retention = 2;
                if (txtRet) txtRet.value = 2;
            }

            if (enabled && (!time || !path)) {
                if (typeof Swal !== 'undefined') return Swal.fire('Aviso', 'Si activas los respaldos, debes especificar una hora y una ruta de destino.', 'warning');
                return;
            }

            try {
                var res = await fetch('/api/configuracion/backup-settings', {
                    method: 'POST',
                    headers: { 'Content-Type': 'application/json' },
                    body: JSON.stringify({ enabled: enabled, time: time, path: path, retention: retention, allowedDbs: allowedDbs })
                });
                
                if (res.ok) {
                    if (typeof Swal !== 'undefined') Swal.fire('Guardado', 'Los ajustes del motor de respaldos programados han sido actualizados.', 'success');
                } else {
                    if (typeof Swal !== 'undefined') Swal.fire('Error', 'No se pudo guardar la configuración.', 'error');
                }
            } catch (e) {
                if (typeof Swal !== 'undefined') Swal.fire('Error', 'Fallo de comunicación.', 'error');
            }
        };

        setInterval(function() {
            cargarBackupSettings();
            cargarBackupHistory();
            cargarBackupFiles();
        }, 10000);
    }

    window._empresasCargadas = false;
    if (document.readyState === 'loading') {
        document.addEventListener('DOMContentLoaded', function() { cargarBackupSettings(); cargarBackupHistory(); cargarBackupFiles(); });
    } else {
        setTimeout(function() { cargarBackupSettings(); cargarBackupHistory(); cargarBackupFiles(); }, 150);
    }
</script>
");
        }
        #pragma warning restore 1998
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [global::Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; }
    }
}
#pragma warning restore 1591
