#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_ContraRecibosCliente), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/ContraRecibosCliente.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    #line default
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Rendering;
    using Microsoft.AspNetCore.Mvc.ViewFeatures;
    #nullable restore
#line 1 "D:\Mis_Desarrollos\EnlaceNegocios_Nube_App\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
#nullable restore
#line 2 "D:\Mis_Desarrollos\EnlaceNegocios_Nube_App\Views\_ViewImports.cshtml"

#line default
#line hidden
#nullable disable
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/ContraRecibosCliente.cshtml")]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_ContraRecibosCliente : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    #nullable disable
    {
        #line hidden
        #pragma warning disable 1998
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            Layout = "~/Views/Shared/_Layout.cshtml";
            
            #line 3 "D:\Mis_Desarrollos\EnlaceNegocios_Nube_App\Views\EnlaceComercialPro\ContraRecibosCliente.cshtml"
  
    ViewData["Title"] = "Mis Contra Recibos";
    ViewData["MenuActivo"] = "ContraRecibos";
    
    int clienteIdLogueado = 0;
    if (User.Identity != null && User.Identity.IsAuthenticated)
    {
        var cIdClaim = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
        int.TryParse(cIdClaim, out clienteIdLogueado);
    }

#line default
#line hidden
#nullable disable

            WriteLiteral("\r\n");
            DefineSection("Styles", async() => {
                WriteLiteral(@"
    <style>
        .filtro-panel {
            background: #ffffff;
            border: 1px solid #dee2e6;
            border-top: 4px solid #198754; /* Verde para clientes */
            border-radius: 8px;
        }

        .resultados-scrollable {
            height: calc(100vh - 350px);
            min-height: 300px;
            overflow-y: auto;
            border: 1px solid #dee2e6;
            background: white;
            border-radius: 8px;
        }

        .resultados-scrollable thead th {
            position: sticky;
            top: 0;
            background-color: #212529 !important;
            color: white;
            z-index: 2;
        }

        .hover-card { transition: all 0.3s ease; border-radius: 1rem; }
        .hover-card:hover { transform: translateY(-5px); box-shadow: 0 .5rem 1rem rgba(0,0,0,.1)!important; }

        ");
                WriteLiteral(@"@media (max-width: 768px) {
            .resultados-scrollable { height: auto; max-height: 400px; }
            .btn-group-sm > .btn, .btn-sm { padding: 0.25rem 0.4rem; font-size: 0.75rem; }
        }
    </style>
");
            }
            );
            WriteLiteral("\r\n<div class=\"toast-container position-fixed bottom-0 end-0 p-3\" style=\"z-index: 1055;\">\r\n    <div id=\"liveToast\" class=\"toast align-items-center text-white border-0\" role=\"alert\" aria-live=\"assertive\" aria-atomic=\"true\">\r\n        <div class=\"d-flex\">\r\n            <div class=\"toast-body fw-bold\" id=\"toastMessage\">Mensaje</div>\r\n            <button type=\"button\" class=\"btn-close btn-close-white me-2 m-auto\" data-bs-dismiss=\"toast\"></button>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n<div class=\"modal fade\" id=\"modalPagosCR\" tabindex=\"-1\" aria-hidden=\"true\">\r\n    <div class=\"modal-dialog modal-lg modal-dialog-centered\">\r\n        <div class=\"modal-content border-success shadow-lg\">\r\n            <div class=\"modal-header bg-success text-white py-2\">\r\n                <h6 class=\"modal-title fw-bold\" id=\"modalPagosCRTitle\">Pagos Aplicados a este Contra Recibo</h6>\r\n                <button type=\"button\" class=\"btn-close btn-close-white\" data-bs-dismiss=\"modal\"></button>\r\n            </div>\r\n            <div class=\"modal-b");
            WriteLiteral("ody p-0\">\r\n                <div class=\"alert alert-light m-2 py-2 small d-flex justify-content-between align-items-center border\">\r\n                    <span><i class=\"bi bi-info-circle text-primary me-2\"></i>Aquí se muestran los pagos registrados oficialmente en BriteVex.</span>\r\n                    <a href=\"/api/EnlaceComercialPro/subir-comprobante\" class=\"btn btn-sm btn-outline-primary fw-bold rounded-pill shadow-sm\"><i class=\"bi bi-folder-symlink me-1\"></i> Ir a mis Comprobantes (PDF)</a>\r\n                </div>\r\n                <table class=\"table table-sm table-hover mb-0\">\r\n                    <thead class=\"table-secondary text-center small fw-bold\">\r\n                        <tr><th>FACTURA</th><th>FECHA PAGO</th><th>FOLIO REP</th><th>UUID (SAT)</th><th class=\"text-end pe-3\">ABONO ($)</th></tr>\r\n                    </thead>\r\n                    <tbody id=\"tbodyPagosCR\" class=\"small text-center align-middle\"></tbody>\r\n                </table>\r\n            </div>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n<d");
            WriteLiteral("iv class=\"container-fluid p-0\">\r\n    <div class=\"d-flex justify-content-between align-items-center mb-3 border-bottom pb-2\">\r\n        <h3 class=\"fw-bold text-dark mb-0 fs-5\"><i class=\"bi bi-folder-check text-success me-2\"></i> Mis Contra Recibos</h3>\r\n    </div>\r\n\r\n    <div class=\"row g-3 mb-4\">\r\n        <div class=\"col-md-6\">\r\n            <div class=\"card border-0 shadow-sm h-100 hover-card border-bottom border-danger border-4\" onclick=\"mostrarSaldosHistoricos(\'PENDIENTE\')\" style=\"cursor: pointer;\" title=\"Haz clic para ver el detalle de esta deuda\">\r\n                <div class=\"card-body p-3 d-flex align-items-center\">\r\n                    <div class=\"bg-danger bg-opacity-10 text-danger rounded-circle p-3 me-3 d-flex align-items-center justify-content-center\" style=\"width: 60px; height: 60px;\">\r\n                        <i class=\"bi bi-exclamation-triangle fs-3\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <p class=\"text-muted mb-0 small fw-bold text-uppercase\">Total Hi");
            WriteLiteral("stórico Pendiente</p>\r\n                        <h3 class=\"fw-bold mb-0 text-dark\" id=\"kpiGlobalPendiente\">Calculando...</h3>\r\n                        <small class=\"text-danger fw-bold\">Saldos que requieren tu pago <i class=\"bi bi-hand-index me-1\"></i>Clic para ver</small>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n        <div class=\"col-md-6\">\r\n            <div class=\"card border-0 shadow-sm h-100 hover-card border-bottom border-info border-4\" onclick=\"mostrarSaldosHistoricos(\'REVISION\')\" style=\"cursor: pointer;\" title=\"Haz clic para ver los pagos que estamos revisando\">\r\n                <div class=\"card-body p-3 d-flex align-items-center\">\r\n                    <div class=\"bg-info bg-opacity-10 text-info rounded-circle p-3 me-3 d-flex align-items-center justify-content-center\" style=\"width: 60px; height: 60px;\">\r\n                        <i class=\"bi bi-hourglass-split fs-3\"></i>\r\n                    </div>\r\n                    <div>\r\n                        <p cl");
            WriteLiteral("ass=\"text-muted mb-0 small fw-bold text-uppercase\">Pagos En Revisión</p>\r\n                        <h3 class=\"fw-bold mb-0 text-dark\" id=\"kpiGlobalRevision\">Calculando...</h3>\r\n                        <small class=\"text-info fw-bold\">Saldos con comprobante subido <i class=\"bi bi-hand-index me-1\"></i>Clic para ver</small>\r\n                    </div>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n    \r\n    <div class=\"card filtro-panel mb-3 shadow-sm\">\r\n        <div class=\"card-body p-3\">\r\n            <div class=\"row g-2 align-items-end\">\r\n                <input type=\"hidden\" id=\"f_cliente\"");
            BeginWriteAttribute("value", " value=\"", 6338, "\"", 6363, 1);
#nullable restore
#line 104 "D:\Mis_Desarrollos\EnlaceNegocios_Nube_App\Views\EnlaceComercialPro\ContraRecibosCliente.cshtml"
WriteAttributeValue("", 6346, clienteIdLogueado, 6346, 17, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">\r\n\r\n                <div class=\"col-md-3\">\r\n                    <label class=\"small fw-bold text-muted\"><i class=\"bi bi-calendar-event me-1\"></i> Desde:</label>\r\n                    <input type=\"date\" id=\"f_inicio\" class=\"form-control border-success\">\r\n                </div>\r\n                <div class=\"col-md-3\">\r\n                    <label class=\"small fw-bold text-muted\"><i class=\"bi bi-calendar-event-fill me-1\"></i> Hasta:</label>\r\n                    <input type=\"date\" id=\"f_fin\" class=\"form-control border-success\">\r\n                </div>\r\n                <div class=\"col-md-3\">\r\n                    <label class=\"small fw-bold text-muted\"><i class=\"bi bi-hash me-1\"></i> Factura o Folio:</label>\r\n                    <input type=\"text\" id=\"f_folio\" class=\"form-control border-success\" placeholder=\"Ej. A-1020\">\r\n                </div>\r\n                <div class=\"col-md-3 text-end d-flex gap-2 justify-content-end\">\r\n                    <button class=\"btn btn-secondary w-100\" onclick=\"limpiarFiltros()\">Limpi");
            WriteLiteral("ar</button>\r\n                    <button class=\"btn btn-success w-100 fw-bold shadow-sm\" onclick=\"aplicarBusqueda()\"><i class=\"bi bi-search me-1\"></i> BUSCAR</button>\r\n                </div>\r\n            </div>\r\n        </div>\r\n    </div>\r\n\r\n    <div class=\"d-flex justify-content-between align-items-center mb-3 flex-wrap gap-2\">\r\n        <div id=\"lblResultados\" class=\"small text-secondary fw-bold\">Seleccione un periodo y presione BUSCAR</div>\r\n        <div class=\"d-flex gap-2\">\r\n            <select id=\"f_estatus_rapido\" class=\"form-select form-select-sm border-dark fw-bold text-dark shadow-sm\" style=\"width: 180px;\" onchange=\"aplicarFiltroLocal()\">\r\n                <option value=\"TODAS\">Mostrar Todos</option>\r\n                <option value=\"EN_REVISION\">? En Revisión</option>\r\n                <option value=\"CON_ADEUDO\">?? Con Saldo Pendiente</option>\r\n                <option value=\"PAGADAS\">? Pagadas al 100%</option>\r\n            </select>\r\n            <div class=\"btn-group shadow-sm\">\r\n                <button");
            WriteLiteral(" type=\"button\" class=\"btn btn-sm btn-primary fw-bold text-white dropdown-toggle\" data-bs-toggle=\"dropdown\"><i class=\"bi bi-file-earmark-pdf me-1\"></i> MI ESTADO DE CUENTA</button>\r\n                <ul class=\"dropdown-menu shadow\">\r\n                    <li><a class=\"dropdown-item fw-bold text-primary\" href=\"#\" onclick=\"imprimirEstadoCuenta(\'resumen\')\"><i class=\"bi bi-list-ul me-2\"></i>Ver Resumen</a></li>\r\n                    <li><a class=\"dropdown-item fw-bold text-success\" href=\"#\" onclick=\"imprimirEstadoCuenta(\'detalle\')\"><i class=\"bi bi-card-list me-2\"></i>Ver Detallado</a></li>\r\n                </ul>\r\n            </div>\r\n            <button class=\"btn btn-sm btn-success fw-bold shadow-sm\" onclick=\"exportarExcel()\"><i class=\"bi bi-file-earmark-excel\"></i> Exportar a Excel</button>\r\n        </div>\r\n    </div>\r\n\r\n    <ul class=\"nav nav-tabs mb-2\" id=\"mainTabs\" role=\"tablist\">\r\n        <li class=\"nav-item\"><button class=\"nav-link active fw-bold py-2 text-success\" data-bs-toggle=\"tab\" data-bs-target=\"#seccionR");
            WriteLiteral("esumen\" type=\"button\"><i class=\"bi bi-folder2-open me-1\"></i> LISTADO DE CONTRA RECIBOS</button></li>\r\n    </ul>\r\n\r\n    <div class=\"tab-content\" id=\"mainTabsContent\">\r\n        <div class=\"tab-pane fade show active\" id=\"seccionResumen\">\r\n            <div class=\"resultados-scrollable shadow-sm\">\r\n                <table class=\"table table-hover mb-0 align-middle\" id=\"tablaResumen\">\r\n                    <thead class=\"small\">\r\n                        <tr>\r\n                            <th style=\"width:100px;\">Folio C.R.</th>\r\n                            <th style=\"width:120px;\" class=\"text-center\">Fecha de Emisión</th>\r\n                            <th>Planta / Sucursal</th>\r\n                            <th class=\"text-center\" style=\"width:100px;\">Facturas</th>\r\n                            <th class=\"text-end\" style=\"width:130px;\">Total ($)</th>\r\n                            <th class=\"text-end\" style=\"width:130px;\">Saldo Adeudado ($)</th>\r\n                            <th class=\"text-center\" style=\"width:120px;\">Esta");
            WriteLiteral("tus</th>\r\n                            <th class=\"text-center\" style=\"width:160px;\">Opciones</th>\r\n                        </tr>\r\n                    </thead>\r\n                    <tbody class=\"small text-muted\" id=\"tbodyResumen\">\r\n                        <tr><td colspan=\"8\" class=\"text-center py-5\"><i class=\"bi bi-search fs-3 d-block mb-2 text-muted opacity-50\"></i> Presiona BUSCAR para cargar tu información...</td></tr>\r\n                    </tbody>\r\n                </table>\r\n            </div>\r\n            <nav id=\"paginacionContenedor\"></nav>\r\n        </div>\r\n    </div>\r\n</div>\r\n\r\n");
            DefineSection("Scripts", async() => {
                WriteLiteral(@"
    <script src=""https://cdnjs.cloudflare.com/ajax/libs/xlsx/0.18.5/xlsx.full.min.js""></script>
    <script>
        let datosGlobalesResumen = [];
        let datosHistoricosCompletos = []; 
        let datosFiltrados = [];
        let paginaActual = 1;
        const filasPorPagina = 50;

        function mostrarToast(mensaje, tipo = 'success') {
            const toastEl = document.getElementById('liveToast');
            const toastMsg = document.getElementById('toastMessage');
            toastMsg.innerText = mensaje;
            toastEl.className = `toast align-items-center text-white border-0 bg-${tipo}`;
            new bootstrap.Toast(toastEl, { delay: 3000 }).show();
        }

        function darFormatoFecha(fecha) {
            let mes = '' + (fecha.getMonth() + 1), dia = '' + fecha.getDate(), anio = fecha.getFullYear();
            if (mes.length < 2) mes = '0' + mes;
            if (dia.length < 2) dia = '0' + dia;
            return [anio, mes, dia].join('-');
        }

        function escaparHtml(valor) {
            return String(valor ?? '').replace(/[&<>""']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '""': '&quot;', ""'"": '&#39;' })[c]);
        }
");
                WriteLiteral(@"
        // =========================================================================
        // NUEVAS FUNCIONES PARA LOS RECUADROS CLICKEABLES
        // =========================================================================
        async function cargarSaldosGlobales() {
            const cId = document.getElementById('f_cliente').value;
            if (!cId || cId == ""0"") return;

            try {
                const res = await fetch(`/api/EnlaceComercialPro/buscar-registros?clienteId=${cId}`);
                datosHistoricosCompletos = await res.json(); 

                let totalPendiente = 0;
                let totalEnRevision = 0;

                datosHistoricosCompletos.forEach(r => {
                    if (r.saldo > 1.00) {
                        if (r.pagosSubidos > 0) {
                            totalEnRevision += r.saldo;
                        } else {
                            totalPendiente += r.saldo;
                        }
                    }
     ");
                WriteLiteral(@"           });

                document.getElementById('kpiGlobalPendiente').innerText = `$${totalPendiente.toLocaleString('es-MX', { minimumFractionDigits: 2 })}`;
                document.getElementById('kpiGlobalRevision').innerText = `$${totalEnRevision.toLocaleString('es-MX', { minimumFractionDigits: 2 })}`;
            } catch (e) {
                console.error(""Error al cargar saldos globales"", e);
                document.getElementById('kpiGlobalPendiente').innerText = ""Error"";
                document.getElementById('kpiGlobalRevision').innerText = ""Error"";
            }
        }

        function mostrarSaldosHistoricos(tipo) {
            document.getElementById('f_inicio').value = """";
            document.getElementById('f_fin').value = """";
            document.getElementById('f_folio').value = """";

            datosGlobalesResumen = [...datosHistoricosCompletos];

            const selectEstatus = document.getElementById('f_estatus_rapido');
            if (tipo === 'PENDIE");
                WriteLiteral(@"NTE') {
                selectEstatus.value = ""CON_ADEUDO"";
                mostrarToast(""Mostrando todo el historial de deudas pendientes."", ""danger"");
            } else if (tipo === 'REVISION') {
                selectEstatus.value = ""EN_REVISION"";
                mostrarToast(""Mostrando todos los pagos en revisión."", ""info"");
            }

            aplicarFiltroLocal();
        }
        // =========================================================================

        async function verPagosContraRecibo(idContraRecibo) {
            const modalEl = document.getElementById('modalPagosCR');
            const tbody = document.getElementById('tbodyPagosCR');
            document.getElementById('modalPagosCRTitle').innerText = `Pagos aplicados al Contra Recibo #${idContraRecibo}`;
            tbody.innerHTML = `<tr><td colspan=""5"" class=""text-center py-3"">? Buscando pagos...</td></tr>`;
            new bootstrap.Modal(modalEl).show();
            
            try {
                c");
                WriteLiteral(@"onst resCR = await fetch(`/api/EnlaceComercialPro/registro/${idContraRecibo}`);
                const crData = await resCR.json();
                let html = ''; let totalAbonadoCR = 0; let pagosEncontrados = 0;
                        
                if (!crData.detalles || crData.detalles.length === 0) {
                    tbody.innerHTML = `<tr><td colspan=""5"" class=""text-center py-4 text-warning fw-bold"">Este Contra Recibo no tiene facturas registradas.</td></tr>`;
                    return;
                }
                
                for (let f of crData.detalles) {
                    try {
                        const resPagos = await fetch(`/api/EnlaceComercialPro/pagos-factura/${f.folio}`);
                        if (resPagos.ok) {
                            const pagos = await resPagos.json();
                            pagos.forEach(p => {
                                pagosEncontrados++;
                                let monto = p.montoAbonado || p.MontoAbonado ||");
                WriteLiteral(@" 0;
                                totalAbonadoCR += monto;
                                html += `<tr>
                                    <td class=""fw-bold text-success"">${escaparHtml(f.folio)}</td>
                                    <td>${p.fecha ? new Date(p.fecha).toLocaleDateString() : 'N/A'}</td>
                                    <td class=""fw-bold"">${escaparHtml(p.folioInterno)}</td>
                                    <td style=""font-size: 0.65rem;"" class=""text-muted"">${escaparHtml(p.uuid)}</td>
                                    <td class=""text-end pe-3 fw-bold text-dark"">$${monto.toLocaleString('es-MX', { minimumFractionDigits: 2 })}</td>
                                </tr>`;
                            });
                        }
                    } catch (e) { }
                }
                
                tbody.innerHTML = pagosEncontrados === 0
                ? `<tr><td colspan=""5"" class=""text-center py-4 text-danger fw-bold""><i class=""bi bi-x-circle me-2""></i>Aún no hemos aplicado pagos a estas f");
                WriteLiteral(@"acturas.</td></tr>`
                : html + `<tr class=""table-success fw-bold text-dark border-top border-success""><td colspan=""4"" class=""text-end py-2"">TOTAL PAGADO:</td><td class=""text-end pe-3 py-2 fs-6 text-success"">$${totalAbonadoCR.toLocaleString('es-MX', { minimumFractionDigits: 2 })}</td></tr>`;
            
            } catch (err) { 
                tbody.innerHTML = `<tr><td colspan=""5"" class=""text-center py-4 text-danger fw-bold"">Error de conexión al obtener los documentos.</td></tr>`; 
            }
        }

        function descargarPaqueteFacturas(idContraRecibo) {
            mostrarToast(""Preparando tu archivo ZIP..."", ""success"");
            window.location.href = `/api/EnlaceComercialPro/descargar-paquete/${idContraRecibo}`;
        }

        function imprimirEstadoCuenta(tipoReporte) {
            const cId = document.getElementById('f_cliente').value;
            const ini = document.getElementById('f_");
                WriteLiteral(@"inicio').value;
            const fin = document.getElementById('f_fin').value;

            if (!cId || cId == ""0"") {
                Swal.fire('Atención', 'Tu usuario no tiene una empresa asignada. Contacta a soporte.', 'warning');
                return;
            }
                
            let fechaInicioRpt = ini;
            let fechaFinRpt = fin;
                
            if(!ini || !fin){
                const hoy = new Date();
                fechaInicioRpt = darFormatoFecha(new Date(hoy.getFullYear() - 1, hoy.getMonth(), 1));
                fechaFinRpt = darFormatoFecha(hoy);
                mostrarToast(""Generando reporte del último año..."", ""info"");
            }

            let url = `/api/EnlaceComercialPro/imprimir-estado-cuenta?clienteId=${cId}&inicio=${fechaInicioRpt}&fin=${fechaFinRpt}&tipo=${tipoReporte}`;
            window.open(url, '_blank');
        }

        async function aplicarBusqueda() {
            const cId = document.getElementById('f_cliente').value;
                
            if (!cId || cId == ""0"") {
 ");
                WriteLiteral(@"               document.getElementById('tbodyResumen').innerHTML = '<tr><td colspan=""8"" class=""text-center py-5 text-danger fw-bold"">Tu usuario no está vinculado a ninguna empresa. Contacta a tu asesor de ventas.</td></tr>';
                return;
            }

            const ini = document.getElementById('f_inicio').value;
            const fin = document.getElementById('f_fin').value;
            const fol = document.getElementById('f_folio').value;
                
            document.getElementById('tbodyResumen').innerHTML = '<tr><td colspan=""8"" class=""text-center py-5"">? Obteniendo tu información...</td></tr>';
                
            try {
                const res = await fetch(`/api/EnlaceComercialPro/buscar-registros?clienteId=${cId}&inicio=${ini}&fin=${fin}&folio=${fol}`);
                datosGlobalesResumen = await res.json();
                document.getElementById('f_estatus_rapido').value = ""TODAS"";
                aplicarFiltroLocal();
            } catch(e) {
     ");
                WriteLiteral(@"           document.getElementById('tbodyResumen').innerHTML = '<tr><td colspan=""8"" class=""text-center py-5 text-danger"">Error de conexión con el servidor.</td></tr>';
            }
        }

        function aplicarFiltroLocal() {
            const est = document.getElementById('f_estatus_rapido').value;
            paginaActual = 1;
            const mrg = 1.00;

            if (est === ""PAGADAS"") {
                datosFiltrados = datosGlobalesResumen.filter(r => r.saldo <= mrg);
            } else if (est === ""EN_REVISION"") {
                datosFiltrados = datosGlobalesResumen.filter(r => r.saldo > mrg && r.pagosSubidos > 0);
            } else if (est === ""CON_ADEUDO"") {
                datosFiltrados = datosGlobalesResumen.filter(r => r.saldo > mrg && (!r.pagosSubidos || r.pagosSubidos === 0));
            } else {
                datosFiltrados = [...datosGlobalesResumen];
            }
                
            let sT = 0; let sS = 0;
            datosFiltrados.forEach(r => {");
                WriteLiteral(@" sT += r.total || 0; sS += r.saldo || 0; });
                
            document.getElementById('lblResultados').innerHTML = `
            <span class=""badge bg-success fs-6 me-2 shadow-sm"">${datosFiltrados.length} Registros</span>
            <span class=""text-dark me-3""><i class=""bi bi-cash-stack""></i> Total Comprado en Pantalla: <b>$${sT.toLocaleString('es-MX', { minimumFractionDigits: 2 })}</b></span>
            <span class=""text-danger""><i class=""bi bi-exclamation-triangle""></i> Adeudo en Pantalla: <b>$${sS.toLocaleString('es-MX', { minimumFractionDigits: 2 })}</b></span>`;

            renderizarTablaResumen();
        }

        function renderizarTablaResumen() {
            const tbody = document.getElementById('tbodyResumen'); tbody.innerHTML = '';
            const dP = datosFiltrados.slice((paginaActual - 1) * filasPorPagina, paginaActual * filasPorPagina);
            if (dP.length === 0) { tbody.innerHTML = '<tr><td colspan=""8"" class=""text-center py-5 text-muted"">No se encontraro");
                WriteLiteral(@"n contra recibos con estos filtros.</td></tr>'; return; }
                
            dP.forEach(r => {
                let etq = """";
                        
                if (r.saldo <= 1.00) {
                    etq = `<span class=""badge bg-success w-100 py-2"" title=""Pago aplicado en sistema""><i class=""bi bi-check-circle me-1""></i>PAGADO</span>`;
                } else if (r.pagosSubidos > 0) {
                    etq = `<span class=""badge bg-info text-dark w-100 py-2"" title=""Comprobante subido. Esperando aplicación""><i class=""bi bi-hourglass-split me-1""></i>EN REVISIÓN</span>`;
                } else {
                    etq = `<span class=""badge bg-danger w-100 py-2"" title=""Pago pendiente""><i class=""bi bi-exclamation-triangle me-1""></i>PENDIENTE</span>`;
                }

                tbody.innerHTML += `<tr>
                <td class=""fw-bold text-success fs-6"">#${r.id}</td>
                <td class=""text-center"">${r.fecha ? new Date(r.fecha).toLocaleDateString() : 'N/A'}</td>
");
                WriteLiteral(@"                <td class=""text-truncate"" style=""max-width:150px;"" title=""${escaparHtml(r.planta || 'Principal')}"">${escaparHtml(r.planta || 'Principal')}</td>
                <td class=""text-center fw-bold text-muted"">${escaparHtml(r.facturas)}</td>
                <td class=""text-end text-dark"">$${(r.total || 0).toLocaleString('es-MX', { minimumFractionDigits: 2 })}</td>
                <td class=""text-end fw-bold text-danger"">$${(r.saldo || 0).toLocaleString('es-MX', { minimumFractionDigits: 2 })}</td>
                <td class=""text-center"">${etq}</td>
                <td class=""text-center text-nowrap"">
                <button class=""btn btn-sm btn-outline-success"" title=""Ver e Imprimir Formato"" onclick=""window.open('/api/EnlaceComercialPro/imprimir-formato/${r.id}', '_blank')""><i class=""bi bi-printer""></i></button>
                <button class=""btn btn-sm btn-outline-primary ms-1"" title=""Ver Mis Pagos"" onclick=""verPagosContraRecibo(${r.id})""><i class=""bi bi-folder2-open""></i></button>
                <button class=""btn btn-sm btn-ou");
                WriteLiteral(@"tline-secondary text-dark ms-1"" title=""Descargar mis facturas (ZIP)"" onclick=""descargarPaqueteFacturas(${r.id})""><i class=""bi bi-file-zip""></i></button>
                </td>
                </tr>`;
            });
            renderizarPaginacion();
        }

        function renderizarPaginacion() {
            const tP = Math.ceil(datosFiltrados.length / filasPorPagina);
            const cont = document.getElementById('paginacionContenedor');
            if (tP <= 1) { cont.innerHTML = ''; return; }
            let h = `<ul class=""pagination pagination-sm justify-content-end mb-0 mt-3""><li class=""page-item ${paginaActual === 1 ? 'disabled' : ''}""><a class=""page-link text-success"" href=""#"" onclick=""cambiarPagina(${paginaActual - 1}); return false;"">&laquo;</a></li>`;
            for (let i = 1; i <= tP; i++) h += `<li class=""page-item ${paginaActual === i ? 'active' : ''}""><a class=""page-link ${paginaActual === i ? 'bg-success border-success' : 'text-success'}"" href=""#"" onclick=""cambiarPagina(");
                WriteLiteral(@"${i}); return false;"">${i}</a></li>`;
            cont.innerHTML = h + `<li class=""page-item ${paginaActual === tP ? 'disabled' : ''}""><a class=""page-link text-success"" href=""#"" onclick=""cambiarPagina(${paginaActual + 1}); return false;"">&raquo;</a></li></ul>`;
        }

        function cambiarPagina(p) {
            if (p >= 1 && p <= Math.ceil(datosFiltrados.length / filasPorPagina)) {
                paginaActual = p;
                renderizarTablaResumen();
            }
        }

        function limpiarFiltros() {
            document.getElementById('f_folio').value = """";
            const hoy = new Date();
            document.getElementById('f_inicio').value = darFormatoFecha(new Date(hoy.getFullYear(), hoy.getMonth() - 2, 1));
            document.getElementById('f_fin').value = darFormatoFecha(new Date(hoy.getFullYear(), hoy.getMonth() + 1, 0));
            aplicarBusqueda();
        }

        window.onload = async () => {
            const hoy = new Date();
            doc");
                WriteLiteral(@"ument.getElementById('f_inicio').value = darFormatoFecha(new Date(hoy.getFullYear(), hoy.getMonth() - 2, 1));
            document.getElementById('f_fin').value = darFormatoFecha(new Date(hoy.getFullYear(), hoy.getMonth() + 1, 0));
                
            const cId = document.getElementById('f_cliente').value;
            if(cId && cId !== ""0"") {
                await cargarSaldosGlobales(); 
                aplicarBusqueda(); 
            } else {
                document.getElementById('tbodyResumen').innerHTML = '<tr><td colspan=""8"" class=""text-center py-5 text-danger fw-bold""><i class=""bi bi-exclamation-triangle fs-3 d-block mb-2""></i>Tu usuario no está vinculado a una empresa. Contacta a soporte técnico.</td></tr>';
            }
        };

        function exportarExcel() {
            if (datosFiltrados.length === 0) return Swal.fire('Sin datos', 'No hay registros para exportar a Excel.', 'info');
            const datosLimpios = datosFiltrados.map(r => {
                let estatu");
                WriteLiteral(@"sTexto = ""PENDIENTE"";
                if (r.saldo <= 1.00) estatusTexto = ""PAGADO"";
                else if (r.pagosSubidos > 0) estatusTexto = ""EN REVISIÓN"";

                return {
                    ""Folio C.R."": r.id,
                    ""Fecha Emisión"": r.fecha ? new Date(r.fecha).toLocaleDateString() : '',
                    ""Sucursal / Planta"": r.planta || 'Principal',
                    ""Cant. Facturas"": r.facturas,
                    ""Monto Comprado ($)"": r.total,
                    ""Saldo Adeudado ($)"": r.saldo,
                    ""Estatus de Pago"": estatusTexto
                };
            });

            const hoja = XLSX.utils.json_to_sheet(datosLimpios);
            const libro = XLSX.utils.book_new();
            XLSX.utils.book_append_sheet(libro, hoja, ""Mis_Contra_Recibos"");
            XLSX.writeFile(libro, `Mis_ContraRecibos_${darFormatoFecha(new Date())}.xlsx`);
        }
    </script>
");
            }
            );
        }
        #pragma warning restore 1998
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
    }
}
#pragma warning restore 1591
