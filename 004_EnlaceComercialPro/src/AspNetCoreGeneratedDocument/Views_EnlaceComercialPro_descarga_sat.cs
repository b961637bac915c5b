/*
 * Renders the SAT bulk-download page. The left column lets the user pick CIEC password or e.firma
 * certificate login, then a year, a month and whether invoices were issued or received. The right
 * column swaps from an intro panel to a live status panel. ExecuteAsync writes the markup top to
 * bottom, fills the year and month lists from the server clock, and hands a Scripts section with
 * the page's JavaScript and styles to the shared layout. In the browser, iniciarDescarga reads the
 * controls by id, posts them as multipart form data to the descarga-sat-rpa endpoint, and turns
 * the returned logs into a clickable step list with screenshots.
 */
#pragma warning disable 1591

[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_descarga_sat), @"mvc.1.0.view", @"/Views/EnlaceComercialPro/descarga-sat.cshtml")]
namespace AspNetCoreGeneratedDocument
{
    // The class is a RazorPage over dynamic, so the page has no typed model. The metadata
    // attribute records the view identifier that MVC matches against. CreateNewOnMetadataUpdate
    // tells hot reload to build a fresh type instead of patching this one in place.
    [global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/descarga-sat.cshtml")]
    [global::System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    #nullable restore
    internal sealed class Views_EnlaceComercialPro_descarga_sat : global::Microsoft.AspNetCore.Mvc.Razor.RazorPage<
#nullable restore
dynamic
#nullable disable
    >
    {
        /// <summary>
        /// Runs once per request. It sets the layout and ViewData first, then writes literal markup
        /// and loop output into the page buffer in document order, and last registers the Scripts
        /// section. Because a layout is set, the buffered body is later rendered inside that
        /// layout. If the layout never renders a section named Scripts, ASP.NET Core reports an
        /// error at render time.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
#nullable restore
#line 2 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
  
    // ViewData is shared with the layout for the same request, so Title and MenuActivo are
    // readable there when the layout renders.
    ViewData["Title"] = "Descarga Masiva SAT";
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["MenuActivo"] = "Fiscal";

#line default
#line hidden
#nullable disable
            // The header text and badge are fixed markup; no script on this page changes them
            // later.
            WriteLiteral(@"
<div class=""container-fluid mt-4"">
    <div class=""row justify-content-center"">
        <div class=""col-xl-9 col-lg-10"">
            <div class=""card shadow-lg border-0 overflow-hidden"" style=""border-radius: 15px;"">
                <div class=""card-header bg-gradient-dark p-4 d-flex justify-content-between align-items-center"" style=""background: linear-gradient(135deg, #1a1a1a 0%, #343a40 100%); color: white;"">
                    <div>
                        <h3 class=""mb-0 fw-bold""><i class=""bi bi-robot me-2""></i> Asistente de Descarga SAT</h3>
                        <p class=""text-info small mb-0 mt-1 opacity-75"">Sincronización automática de XMLs vía Web Scraping</p>
                    </div>
                    <div class=""text-end"">
                        <span class=""badge bg-success-subtle text-success px-3 py-2 border border-success""><i class=""bi bi-shield-check me-1""></i> Conexión Segura</span>
                    </div>
                </div>
                
                <div ");
            // The two pill buttons switch Bootstrap tab panes through data-bs-target and also call
            // setAuthMode, which writes CIEC or FIEL into the hidden authMode input. That hidden
            // value, not the visible tab, decides which credentials iniciarDescarga sends.
            WriteLiteral(@"class=""card-body p-0"">
                    <div class=""row g-0"">
                        <!-- Columna de Configuración -->
                        <div class=""col-md-5 p-4 bg-light border-end"">
                            <h5 class=""fw-bold mb-4 text-primary""><i class=""bi bi-key-fill me-2""></i> Credenciales de Acceso</h5>
                            
                            <ul class=""nav nav-pills nav-justified mb-4 bg-white p-1 rounded shadow-sm border"" id=""authTab"" role=""tablist"">
                                <li class=""nav-item"">
                                    <button class=""nav-link active small py-1"" id=""ciec-tab"" data-bs-toggle=""pill"" data-bs-target=""#auth-ciec"" type=""button"" onclick=""setAuthMode('CIEC')"">CIEC (Contraseña)</button>
                                </li>
                                <li class=""nav-item"">
                                    <button class=""nav-link small py-1"" id=""fiel-tab"" data-bs-toggle=""pill"" data-bs-target=""#auth-fiel"" type=""button"" onclick=""s");
            // The form itself is never submitted, so its enctype has no effect; the script builds
            // its own FormData from element ids. authMode starts as CIEC to match the tab marked
            // active. The RFC input is readonly with a preset value, so the user cannot change the
            // RFC that gets posted.
            WriteLiteral(@"etAuthMode('FIEL')"">e.firma (FIEL)</button>
                                </li>
                            </ul>

                            <form id=""formDescarga"" enctype=""multipart/form-data"">
                                <input type=""hidden"" id=""authMode"" value=""CIEC"">
                                <div class=""mb-3"">
                                    <label class=""form-label fw-bold small"">RFC del Contribuyente</label>
                                    <input type=""text"" id=""rfc"" class=""form-control form-control-lg font-monospace text-uppercase"" value=""EJM010101AB1"" readonly>
                                </div>

                                <div class=""tab-content"" id=""authTabContent"">
                                    <div class=""tab-pane fade show active"" id=""auth-ciec"">
                                        <div class=""mb-3"">
                                            <label class=""form-label fw-bold small"">Contraseña (CIEC)</label>
                               ");
            // The CIEC value is read only when authMode is CIEC. An empty value stops the run
            // before any request is sent or any part of the UI changes.
            WriteLiteral(@"             <div class=""input-group"">
                                                <input type=""password"" id=""ciec"" class=""form-control"" placeholder=""••••••••"">
                                                <button class=""btn btn-outline-secondary"" type=""button"" onclick=""togglePassword('ciec')""><i class=""bi bi-eye""></i></button>
                                            </div>
                                        </div>
                                    </div>
                                    <div class=""tab-pane fade"" id=""auth-fiel"">
                                        <div class=""mb-3"">
                                            <label class=""form-label fw-bold small"">Archivo Certificado (.cer)</label>
                                            <input type=""file"" id=""fielCer"" class=""form-control form-control-sm"" accept="".cer"">
                                        </div>
                                        <div class=""mb-3"">
                                           ");
            // The .cer and .key pickers filter the file dialog by extension only. iniciarDescarga
            // sends the first selected file of each, plus the key password, and refuses to start
            // if any of the three is missing.
            WriteLiteral(@" <label class=""form-label fw-bold small"">Llave Privada (.key)</label>
                                            <input type=""file"" id=""fielKey"" class=""form-control form-control-sm"" accept="".key"">
                                        </div>
                                        <div class=""mb-3"">
                                            <label class=""form-label fw-bold small"">Contraseña de la Llave</label>
                                            <div class=""input-group"">
                                                <input type=""password"" id=""fielPass"" class=""form-control form-control-sm"" placeholder=""Contraseña e.firma"">
                                                <button class=""btn btn-outline-secondary"" type=""button"" onclick=""togglePassword('fielPass')""><i class=""bi bi-eye""></i></button>
                                            </div>
                                        </div>
                                    </div>
                                </div>

         ");
            // The year select is filled by the loop below. No year option carries a selected
            // attribute, so the browser shows the first option, which is the current year.
            WriteLiteral(@"                       <hr class=""my-3"">

                                <h5 class=""fw-bold mb-3 text-primary""><i class=""bi bi-calendar-range me-2""></i> Periodo a Descargar</h5>
                                <div class=""row g-2"">
                                    <div class=""col-md-6 mb-3"">
                                        <label class=""form-label small"">Año</label>
                                        <select id=""anio"" class=""form-select"">
");
#nullable restore
#line 70 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                             // Counts down from the server's current year to 2020,
                                             // so the list is newest first and holds (current year
                                             // minus 2019) entries. DateTime.Now reads the
                                             // server's local clock, not the visitor's.
                                             for (int a = DateTime.Now.Year; a >= 2020; a--) {

#line default
#line hidden
#nullable disable
            // Each pass writes one option whose value and text are both the year number, so Anio
            // is posted as a plain integer string.
            WriteLiteral(" <option");
            // BeginWriteAttribute, WriteAttributeValue and EndWriteAttribute run as a group, so
            // the prefix and the closing quote wrap the value written between them.
            BeginWriteAttribute("value", " value=\"", 5831, "\"", 5841, 1);
#nullable restore
#line 70 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
WriteAttributeValue("", 5839, a, 5839, 2, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line 70 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                                                      // Write HTML-encodes its argument; for an int this
                                                                      // leaves the digits unchanged, so the visible text
                                                                      // matches the value attribute.
                                                                      Write(a);

#line default
#line hidden
#nullable disable
            WriteLiteral("</option> ");
#nullable restore
#line 70 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                                                             } 

#line default
#line hidden
#nullable disable
            WriteLiteral(@"                                        </select>
                                    </div>
                                    <div class=""col-md-6 mb-3"">
                                        <label class=""form-label small"">Mes</label>
                                        <select id=""mes"" class=""form-select"">
");
#nullable restore
#line 75 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                             // Months are numbered 1 to 12, so Mes is posted as a
                                             // number whatever language the displayed name is in.
                                             for (int c = 1; c <= 12; c++) {

#line default
#line hidden
#nullable disable
            WriteLiteral("                                                <option");
            BeginWriteAttribute("value", " value=\"", 6316, "\"", 6326, 1);
#nullable restore
#line 76 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
WriteAttributeValue("", 6324, c, 6324, 2, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            BeginWriteAttribute("selected", " selected=\"", 6327, "\"", 6364, 1);
#nullable restore
#line 76 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
// With a single boolean value, Razor writes selected="selected" when it is true and drops the
// attribute entirely when it is false. Only the option equal to the server's current month, for
// example 3 in March, ends up preselected.
WriteAttributeValue("", 6338, c == DateTime.Now.Month, 6338, 26, false);

#line default
#line hidden
#nullable disable
            EndWriteAttribute();
            WriteLiteral(">");
#nullable restore
#line 76 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                                                                                               // GetMonthName follows the current culture at render
                                                                                                               // time, so the label changes with it: month 1 reads
                                                                                                               // enero under a Spanish culture and January under
                                                                                                               // English, while the value stays 1.
                                                                                                               Write(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(c));

#line default
#line hidden
#nullable disable
            WriteLiteral("</option> \r\n");
#nullable restore
#line 77 "C:\Users\elneto\.nuget\packages\enlacesuite.ui\1.0.0\staticwebassets\Views\EnlaceComercialPro\descarga-sat.cshtml"
                                             } 

#line default
#line hidden
#nullable disable
            // The tipo values emitidos and recibidos are posted verbatim as Tipo. INICIAR is a
            // type="button" element, so pressing it calls iniciarDescarga and never submits the
            // form.
            WriteLiteral(@"                                        </select>
                                    </div>
                                </div>

                                <div class=""mb-3"">
                                    <label class=""form-label small"">Tipo de Comprobantes</label>
                                    <select id=""tipo"" class=""form-select"">
                                        <option value=""emitidos"">Emitidos (Ventas)</option>
                                        <option value=""recibidos"">Recibidos (Gastos)</option>
                                    </select>
                                </div>

                                <div class=""d-flex gap-2 mt-3"">
                                    <button type=""button"" class=""btn btn-primary btn-lg flex-grow-1 shadow-sm hover-lift"" onclick=""iniciarDescarga()"" id=""btnIniciar"">
                                        <i class=""bi bi-play-circle-fill me-2""></i> INICIAR
                                    </button>
           ");
            // The stop button starts hidden with d-none. iniciarDescarga shows it when a run
            // begins and hides it again once a response arrives. The right column begins with
            // pantallaVacia visible, and the script toggles d-none between it and pantallaRobot.
            WriteLiteral(@"                         <button type=""button"" class=""btn btn-outline-danger btn-lg d-none"" onclick=""detenerRobot()"" id=""btnDetener"">
                                        <i class=""bi bi-stop-circle-fill""></i> DETENER
                                    </button>
                                </div>
                            </form>
                        </div>

                        <!-- Columna de Estado/Robot -->
                        <div class=""col-md-7 p-4 bg-white d-flex flex-column"">
                            <div id=""pantallaVacia"" class=""text-center my-auto py-5"">
                                <i class=""bi bi-clouds fs-1 text-secondary opacity-25 mb-3 d-block"" style=""font-size: 5rem !important;""></i>
                                <h4 class=""fw-bold text-muted"">Gestor de XMLs</h4>
                                <p class=""px-5 text-secondary"">Ingresa tus credenciales y selecciona un periodo para que el Robot sincronice tus comprobantes directamente desde el portal ofici");
            WriteLiteral(@"al del SAT.</p>
                                <div class=""alert alert-warning mx-4 text-start mt-4 border-0 shadow-sm"" style=""font-size: 0.85rem;"">
                                    <i class=""bi bi-exclamation-triangle-fill me-2""></i> <strong>Aviso:</strong> El proceso puede tardar unos minutos dependiendo de la saturación del portal del SAT y el volumen de documentos.
                                </div>
                            </div>

                            <div id=""pantallaRobot"" class=""d-none animate__animated animate__fadeIn"">
                                <div class=""d-flex align-items-center mb-4"">
                                    <div class=""spinner-grow text-primary me-3"" role=""status""></div>
                                    <div class=""flex-grow-1"">
                                        <div class=""d-flex justify-content-between align-items-end mb-1"">
                                            <h5 class=""mb-0 fw-bold"" id=""robotStatus"">Robot Iniciando...</h5>
   ");
            // timerRobot shows 00:00 until startTimer's first one-second tick. robotBar starts at
            // 10% width and is set to 100% only after a successful response; nothing moves it in
            // between.
            WriteLiteral(@"                                         <span class=""badge bg-secondary font-monospace"" id=""timerRobot"">00:00</span>
                                        </div>
                                        <div class=""progress"" style=""height: 6px;"">
                                            <div id=""robotBar"" class=""progress-bar progress-bar-striped progress-bar-animated"" role=""progressbar"" style=""width: 10%""></div>
                                        </div>
                                    </div>
                                </div>

                                <div class=""bg-dark rounded p-2 shadow-inner position-relative mb-3"" style=""min-height: 350px; background: #000 !important;"">
                                    <div class=""position-absolute top-0 end-0 p-3"" style=""z-index: 10;"">
                                        <span class=""badge bg-danger animate__animated animate__pulse animate__infinite""><i class=""bi bi-record-circle me-1""></i> EN VIVO</span>
                      ");
            // The screenshot image has no src until a successful run sets it to the last log's
            // screenshotUrl, or until a log entry is clicked. Clicking the image opens
            // ampliarImagen with its current src. consoleRobot grows by one line per logConsole
            // call and scrolls itself to the bottom.
            WriteLiteral(@"              </div>
                                    <img id=""screenshotRobot"" class=""img-fluid rounded opacity-75"" style=""border: 1px solid #333; cursor: pointer;"" onclick=""ampliarImagen(this.src)"">
                                    <div id=""consoleRobot"" class=""p-3 text-success font-monospace small"" style=""overflow-y: auto; max-height: 80px; background: rgba(0,0,0,0.8);"">
                                        > Esperando respuesta del portal...
                                    </div>
                                </div>

                                <div class=""p-3 bg-light rounded border"">
                                    <h6 class=""fw-bold small mb-2""><i class=""bi bi-journal-text me-2""></i> Bitácora de Operación:</h6>
                                    <div id=""logPasos"" class=""list-group list-group-flush border rounded bg-white"" style=""max-height: 200px; overflow-y: auto;"">
                                        <!-- Aquí se agregan los pasos dinámicos -->
                ");
            // logPasos starts empty and is cleared at the start of each run. addStepLog then fills
            // it with the newest entry on top.
            WriteLiteral(@"                    </div>
                                </div>
                            </div>
                        </div>
                    </div>
                </div>
            </div>
        </div>
    </div>
</div>

");
            // Everything inside this callback goes into the Scripts section rather than the body,
            // so the layout decides where the script and style blocks appear.
            DefineSection("Scripts", async() => {
                // timerInterval holds the setInterval handle and startTime holds the run's start
                // in milliseconds; both are page globals shared by startTimer and stopTimer.
                // Worked example for an elapsed time of 125400 ms: floor(125400/60000) = 2 gives
                // "02", and floor((125400 % 60000)/1000) = floor(5400/1000) = 5 gives "05", so the
                // badge shows 02:05. padStart only pads up to two digits, so minutes past 99 print
                // longer. detenerRobot stops the clock, restores the intro panel and shows an info
                // dialog.
                WriteLiteral(@"
    <script>
        let timerInterval;
        let startTime;

        function setAuthMode(mode) {
            document.getElementById('authMode').value = mode;
        }

        function startTimer() {
            startTime = Date.now();
            timerInterval = setInterval(() => {
                const elapsed = Date.now() - startTime;
                const min = Math.floor(elapsed / 60000).toString().padStart(2, '0');
                const sec = Math.floor((elapsed % 60000) / 1000).toString().padStart(2, '0');
                document.getElementById('timerRobot').innerText = `${min}:${sec}`;
            }, 1000);
        }

        function stopTimer() {
            clearInterval(timerInterval);
        }

        function detenerRobot() {
            stopTimer();
            resetRobot();
            Swal.fire('Robot Detenido', 'Se ha cancelado la operación actual.', 'info');
        }

        async function iniciarDescarga() {
            const mode = document.getElementById('authMode').value;
            const rfc = document.getElementById('rfc').value;
            
        ");
                // The common fields Rfc, AuthMode, Anio, Mes and Tipo go in first, so the server
                // receives the same keys in both modes and only the credential keys differ. Each
                // validation failure shows a warning dialog and returns before the panels, buttons
                // or timer change, so a rejected click leaves the page exactly as it was.
                WriteLiteral(@"    console.log(""Iniciando con modo:"", mode); // Debug

            const formData = new FormData();
            formData.append('Rfc', rfc);
            formData.append('AuthMode', mode);
            formData.append('Anio', document.getElementById('anio').value);
            formData.append('Mes', document.getElementById('mes').value);
            formData.append('Tipo', document.getElementById('tipo').value);

            if (mode === 'CIEC') {
                const ciec = document.getElementById('ciec').value;
                if (!ciec) { Swal.fire('Error', 'Debes ingresar tu contraseña CIEC.', 'warning'); return; }
                formData.append('Ciec', ciec);
            } else {
                const cer = document.getElementById('fielCer').files[0];
                const key = document.getElementById('fielKey').files[0];
                const pass = document.getElementById('fielPass').value;
                if (!cer || !key || !pass) { 
                    Swal.fire('Error', 'Para us");
                // FormData carries the File objects, so fetch sends a multipart body with a
                // boundary chosen by the browser. The UI switch happens only after validation: the
                // intro panel hides, the status panel shows, and INICIAR is disabled so a second
                // run cannot start a second interval. The step log is cleared before the first
                // entry is written.
                WriteLiteral(@"ar e.firma debes cargar los archivos (.cer, .key) y su contraseña.', 'warning'); 
                    return; 
                }
                formData.append('FielCer', cer);
                formData.append('FielKey', key);
                formData.append('FielPass', pass);
            }

            document.getElementById('pantallaVacia').classList.add('d-none');
            document.getElementById('pantallaRobot').classList.remove('d-none');
            document.getElementById('btnIniciar').disabled = true;
            document.getElementById('btnDetener').classList.remove('d-none');
            document.getElementById('logPasos').innerHTML = ''; 

            startTimer();
            logConsole(""Conectando con el Robot..."");
            addStepLog(""Inicio"", ""Se solicita descarga vía "" + mode);

            try {
                const response = await fetch('/api/EnlaceComercialPro/descarga-sat-rpa', {
                    method: 'POST',
                    body: formData
        ");
                // response.json() runs before response.ok is checked, so both success and error
                // replies are parsed as JSON, and a body that fails to parse goes to the catch
                // block. On success, each entry in result.logs becomes a step through addStepLog.
                // Because addStepLog prepends, the last log ends up at the top, and the preview
                // shows that same entry's screenshotUrl. If logs is missing or empty, the preview
                // stays as it was.
                WriteLiteral(@"        });

                const result = await response.json();
                stopTimer();
                document.getElementById('btnDetener').classList.add('d-none');
                document.getElementById('btnIniciar').disabled = false;

                if (response.ok) {
                    document.getElementById('robotStatus').innerText = ""Proceso Terminado"";
                    document.getElementById('robotBar').style.width = ""100%"";
                    
                    if (result.logs) {
                        result.logs.forEach(l => addStepLog(l.titulo, l.mensaje, l.screenshotUrl));
                        if (result.logs.length > 0) {
                            document.getElementById('screenshotRobot').src = result.logs[result.logs.length - 1].screenshotUrl;
                        }
                    }

                    Swal.fire('Completado', 'Sincronización terminada con éxito.', 'success');
                } else {
                    Swal.fire('Error', r");
                // For a non-ok reply, the dialog shows result.message, falling back to a generic
                // text when it is missing or empty, and resetRobot brings back the intro panel.
                // The catch block handles network failures and unparsable bodies: the timer stops
                // and the intro panel returns, with the error written only to the browser console.
                // In addStepLog, an entry with imgUrl gets a pointer cursor, an image icon and a
                // click handler that loads its screenshot into the preview; an entry without one
                // gets an info icon and no handler.
                WriteLiteral(@"esult.message || 'Error desconocido', 'error');
                    resetRobot();
                }
            } catch (err) {
                console.error(err);
                stopTimer();
                resetRobot();
            }
        }

        function addStepLog(titulo, mensaje, imgUrl = null) {
            const container = document.getElementById('logPasos');
            const item = document.createElement('div');
            item.className = ""list-group-item list-group-item-action py-2"";
            item.style.cursor = imgUrl ? ""pointer"" : ""default"";
            if (imgUrl) item.onclick = () => { document.getElementById('screenshotRobot').src = imgUrl; };
            
            item.innerHTML = `
                <div class=""d-flex w-100 justify-content-between"">
                    <h6 class=""mb-1 fw-bold small text-primary""></h6>
                    <small class=""text-muted""><i class=""bi ${imgUrl ? 'bi-image' : 'bi-info-circle'}""></i></small>
                </");
                // Title and message are set through textContent after the template is in place, so
                // any markup they contain appears as text instead of being parsed. ampliarImagen
                // shows the given URL in a dialog 80% wide, with a close button and no confirm
                // button.
                WriteLiteral(@"div>
                <p class=""mb-1 extra-small text-secondary"" style=""font-size: 0.75rem;""></p>
            `;
            item.querySelector('h6').textContent = titulo;
            item.querySelector('p').textContent = mensaje;
            container.prepend(item);
        }

        function ampliarImagen(src) {
            Swal.fire({
                imageUrl: src,
                imageAlt: 'Evidencia SAT',
                width: '80%',
                showCloseButton: true,
                showConfirmButton: false
            });
        }

        function updateStep(index, status) {
            const steps = document.querySelectorAll('.step-item');
            steps.forEach((s, idx) => {
                if(idx < index) s.innerHTML = `<i class=""bi bi-check-circle-fill text-success me-2""></i> ${s.innerText}`;
                if(idx === index) s.className = ""step-item text-primary fw-bold animate__animated animate__flash animate__infinite"";
            });
        }

        function logConsole(msg) {
            const console = document.getElementById('consoleRobot');
            conso");
                // resetRobot swaps the panels back and re-enables INICIAR but does not stop the
                // timer, so each caller stops it first. In the styles, hover-lift raises the start
                // button by two pixels on hover. The header's inline background outranks the
                // bg-gradient-dark class rule.
                WriteLiteral(@"le.innerHTML += `<br>> ${msg}`;
            console.scrollTop = console.scrollHeight;
        }

        function resetRobot() {
            document.getElementById('pantallaVacia').classList.remove('d-none');
            document.getElementById('pantallaRobot').classList.add('d-none');
            document.getElementById('btnIniciar').disabled = false;
        }
    </script>

    <style>
        .hover-lift:hover {
            transform: translateY(-2px);
            transition: all 0.2s;
        }
        .bg-gradient-dark {
            background: linear-gradient(135deg, #212529 0%, #495057 100%);
        }
        .shadow-inner {
            box-shadow: inset 0 2px 10px rgba(0,0,0,0.5);
        }
    </style>
");
            }
            );
        }
        #nullable restore
        /// <summary>
        /// MVC sets the RazorInject properties when it activates the page, after construction,
        /// which is why each starts as default! and has a private setter. They back the
        /// model-expression, Url, Component, Json and Html helpers available to view code; this
        /// page's own code reads none of them.
        /// </summary>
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
        public global::Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<
#nullable restore
dynamic
#nullable disable
        > Html { get; private set; } = default!;
        #nullable disable
    }
}
#pragma warning restore 1591
