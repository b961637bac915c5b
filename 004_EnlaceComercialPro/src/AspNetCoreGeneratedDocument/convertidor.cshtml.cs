/*
 * Renders a page that turns a purchase-order PDF into an editable spreadsheet of invoice lines. It
 * sets the layout and view data, registers page styles, writes the body markup, and registers a
 * browser script that does all the work client-side. The script reads the dropped PDF's text with
 * pdf.js, groups it into lines, and pulls description, unit price and quantity from each line with
 * a regular expression. It then fills a table whose concept and tax selects are prefilled from a
 * catalog and a learned memory. The catalog and the memory persist in localStorage, and the table
 * is exported with the XLSX library.
 */
#pragma warning disable 1591
[assembly: global::Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemAttribute(typeof(AspNetCoreGeneratedDocument.Views_EnlaceComercialPro_convertidor), @"mvc.1.0.view", @"/Modulos/Facturacion/Views/ConvertidorPage.cshtml")]

namespace AspNetCoreGeneratedDocument
{
    /// <summary>
    /// Registers the page under this identifier. The model type is dynamic, so the view needs no
    /// typed model.
    /// </summary>
    [Microsoft.AspNetCore.Razor.Hosting.RazorCompiledItemMetadataAttribute("Identifier", "/Views/EnlaceComercialPro/convertidor.cshtml")]
    [System.Runtime.CompilerServices.CreateNewOnMetadataUpdateAttribute]
    internal sealed class Views_EnlaceComercialPro_convertidor : Microsoft.AspNetCore.Mvc.Razor.RazorPage<dynamic>
    {
        #line hidden
        public Views_EnlaceComercialPro_convertidor()
        {
        }
        /// <summary>
        /// The Razor runtime fills these properties by injection after construction, which is why
        /// they start as default! and have private setters.
        /// </summary>
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; } = default!;
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<dynamic> Html { get; private set; } = default!;
        #pragma warning disable 1998
        /// <summary>
        /// Writes the page in one pass: view data, then the Styles section, the body markup, and
        /// the Scripts section. Sections are only registered here as delegates, and the layout
        /// decides where they render. Nothing is awaited, so the method finishes synchronously,
        /// which is why warning 1998 is disabled just above.
        /// </summary>
        public async override global::System.Threading.Tasks.Task ExecuteAsync()
        {
            
  
    // Title and MenuActivo go into ViewData, which this view shares with the layout set here.
    Layout = "~/Views/Shared/_Layout.cshtml";
    ViewData["Title"] = "Convertidor a Contalink";
    ViewData["MenuActivo"] = "Convertidor";

#line default
#line hidden
WriteLiteral("\r\n");

            
 // The drop zone's file input is stretched over the whole zone at zero opacity, so a click or drop
 // anywhere on the zone reaches it.
 DefineSection("Styles", async () => {

#line default
#line hidden
WriteLiteral(@"
    <style>
        .smart-drop-zone {
            border: 3px dashed #198754; border-radius: 12px; padding: 40px 20px;
            text-align: center; background-color: #f4fdf8; transition: all 0.3s ease;
            cursor: pointer; position: relative;
        }
        .smart-drop-zone:hover { background-color: #e8f5e9; border-color: #146c43; transform: scale(1.01); }
        .smart-drop-zone input[type=""file""] { position: absolute; width: 100%; height: 100%; top: 0; left: 0; opacity: 0; cursor: pointer; }
        .smart-drop-zone i.icon-main { font-size: 4rem; color: #198754; margin-bottom: 15px; display: block; animation: float 3s ease-in-out infinite; }
        .smart-drop-zone .title { font-weight: 900; font-size: 1.3rem; color: #0f5132; margin-bottom: 8px; }
        .smart-drop-zone .subtitle { font-size: 0.9rem; color: #495057; }

        ");
// The at sign of the keyframes rule sits at the start of its own verbatim literal so it is written
// unchanged. The float animation makes the drop-zone icon bob, and the table rules darken the
// headers and shrink the inputs in each row.
WriteLiteral(@"@keyframes float { 0% { transform: translateY(0px); } 50% { transform: translateY(-10px); } 100% { transform: translateY(0px); } }
        .table-contalink th { background-color: #212529 !important; color: white; }
        .table-contalink input, .table-contalink select { font-size: 0.80rem; padding: 4px 8px; }
    </style>
");

#line default
#line hidden
            }
            );
// The hidden catalog file input is opened by the update button. The reload button clears the table
// but keeps the stored catalog and memory, because the script reads both back from localStorage on
// every load.
WriteLiteral(@"
<div class=""container-fluid p-0"">
    <div class=""d-flex justify-content-between align-items-center mb-3 border-bottom pb-2 flex-wrap gap-2"">
        <h3 class=""fw-bold text-dark mb-0 fs-5""><i class=""bi bi-file-earmark-excel text-success me-2""></i> Convertidor a Contalink</h3>
        <div class=""d-flex gap-2"">
            <input type=""file"" id=""fileCatalogo"" accept="".xlsx, .xls, .csv"" style=""display:none;"" onchange=""procesarCatalogoExcel(this)"">
            <button class=""btn btn-outline-primary btn-sm fw-bold shadow-sm"" onclick=""document.getElementById('fileCatalogo').click()"">
                <i class=""bi bi-cloud-arrow-up-fill""></i> Actualizar Catálogo
            </button>
            <button class=""btn btn-outline-secondary btn-sm fw-bold shadow-sm"" onclick=""location.reload()"">
                <i class=""bi bi-arrow-clockwise""></i> Reiniciar
            </button>
        </div>
    </div>

    <div class=""alert alert-success shadow-sm border-0 d-flex align-items-center"">
        <i class=""bi bi-magic fs-4 me-3 text-success""></i>
        <div>
            <strong>Mapeo Inteligente:</strong> Extracción calibrada para O.C. de ");
// The script replaces the 0 in lblMemoria with the number of learned descriptions as soon as it
// loads. The filePo input starts the PDF flow by calling extraerDatosDelPDF on change.
WriteLiteral(@"Telbedor/prineLia. Memoria activa: <strong id=""lblMemoria"">0</strong>.
        </div>
    </div>

    <div class=""row g-4 mb-4"">
        <div class=""col-12"">
            <div class=""card shadow-sm border-0"">
                <div class=""card-body p-4 d-flex align-items-center justify-content-center"">
                    <div class=""smart-drop-zone w-100"" id=""dropZoneContainer"">
                        <i class=""bi bi-file-earmark-pdf-fill icon-main"" id=""uploadIcon""></i>
                        <div class=""title"" id=""uploadTitle"">Arrastra la Orden de Compra (PDF) aquí</div>
                        <div class=""subtitle"" id=""uploadSubtitle"">Se extraerá la descripción completa, cantidad y precio unitario automáticamente.</div>
                        <input type=""file"" id=""filePo"" accept="".pdf"" onchange=""extraerDatosDelPDF(this)"">
                    </div>
                </div>
            </div>
        </div>
    </div>

    <div class=""card shadow-sm border-0 mb-4"" id=""panelTabla"" style=""disp");
// panelTabla stays hidden until mostrarTabla shows it. The column order here must match the order
// of controls built for each row, because the export reads them by position.
WriteLiteral(@"lay: none;"">
        <div class=""card-header bg-dark text-white fw-bold d-flex justify-content-between align-items-center py-2"">
            <span><i class=""bi bi-table me-2""></i> Previsualización para Contalink</span>
            <span class=""badge bg-primary"" id=""lblPoDetectada"">O.C. Detectada: ---</span>
        </div>
        <div class=""card-body p-0"">
            <div class=""table-responsive"">
                <table class=""table table-hover table-bordered table-contalink mb-0"" id=""tablaContalink"" style=""min-width: 900px;"">
                    <thead class=""text-center small"">
                        <tr>
                            <th style=""width: 80px;"">Cant.</th>
                            <th style=""width: 320px;"">Concepto (Catálogo)</th>
                            <th>Descripción (De la O.C.)</th>
                            <th style=""width: 120px;"">Precio</th>
                            <th style=""width: 100px;"">Desc.</th>
                            <th style=""width: 180px;"">Impuesto</th>
                         ");
WriteLiteral(@"   <th style=""width: 50px;""></th>
                        </tr>
                    </thead>
                    <tbody id=""tbodyContalink"" class=""align-middle""></tbody>
                </table>
            </div>
            <div class=""p-3 text-center"">
                 <button class=""btn btn-sm btn-outline-secondary fw-bold"" onclick=""agregarFilaManual()""><i class=""bi bi-plus-lg""></i> Agregar Fila Manual</button>
            </div>
        </div>
        <div class=""card-footer bg-white border-top text-end py-3"">
            <button class=""btn btn-success fw-bold px-4 shadow-sm"" onclick=""exportarExcelContalink()"">
                <i class=""bi bi-file-earmark-spreadsheet-fill me-2""></i> Descargar Excel para Contalink
            </button>
        </div>
    </div>
</div>

");
            
 // Registers the Scripts section. The inline handlers in the markup above call functions declared
 // at the top level of this script, so those functions must stay global.
 DefineSection("Scripts", async () => {

#line default
#line hidden
// The worker path is set only when pdf.js has loaded. If it has not, no error occurs here; instead
// extraerDatosDelPDF fails inside its try block and shows the error alert. catalogoBase is the
// default catalog: each concept carries the tax option it implies, and impuestos lists the tax
// options offered in every row.
WriteLiteral(@"
    <script src=""https://cdnjs.cloudflare.com/ajax/libs/xlsx/0.18.5/xlsx.full.min.js""></script>
    <script src=""https://cdnjs.cloudflare.com/ajax/libs/pdf.js/2.16.105/pdf.min.js""></script>
    <script>
        if (typeof pdfjsLib !== 'undefined') {
            pdfjsLib.GlobalWorkerOptions.workerSrc = 'https://cdnjs.cloudflare.com/ajax/libs/pdf.js/2.16.105/pdf.worker.min.js';
        }

        // --- 1. CATÁLOGO INICIAL (Basado en tus archivos) ---
        let catalogoBase = {
            conceptos: [
                { nombre: "" SERVICIO NORMAL DE CAFETERIA EMC"", impuesto: ""IVA 8%, Ret. IVA 5.3333%"" },
                { nombre: ""ESPECIALES DE CAFETERIA EMC"", impuesto: ""IVA 8%, Ret. IVA 5.3333%"" },
                { nombre: ""BOLSA HIELO PLANTA BERMUDEZ SEM"", impuesto: ""IVA 8%"" },
                { nombre: ""CENA PLANTA BERMUDEZ SEM"", impuesto: ""IVA 8%"" },
                { nombre: ""CENA PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" },
                { nombre: ""COMIDA PLANTA BERMUDEZ SEM"", impuesto: ""IVA 8%"" },
");
// A catalog saved in localStorage replaces catalogoBase as a whole. Once a catalog has been saved,
// later changes to the default list no longer appear.
WriteLiteral(@"                { nombre: ""COMIDA PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" },
                { nombre: ""DESAYUNO PLANTA BERMUDEZ"", impuesto: ""IVA 8%"" },
                { nombre: ""DESAYUNO PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" },
                { nombre: ""DESAYUNOS Y COMIDAS REGULARES SEM"", impuesto: ""IVA 8%"" },
                { nombre: ""ENTREGAS PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" },
                { nombre: ""GENERICO"", impuesto: ""IVA 8%"" },
                { nombre: ""GUARDIA PLANTA BERMUDEZ"", impuesto: ""IVA 8%"" },
                { nombre: ""GUARDIA PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" },
                { nombre: ""SERVICIO SEM  RETENCION DE EMPLEADOS"", impuesto: ""IVA 8%"" },
                { nombre: ""TIEMPO EXTRA PLANTA BERMUDEZ"", impuesto: ""IVA 8%"" },
                { nombre: ""TIEMPO EXTRA PLANTA PUERTO DE PALOS"", impuesto: ""IVA 8%"" }
            ],
            impuestos: [""IVA 8%"", ""IVA 16%"", ""IVA 8%, Ret. IVA 5.3333%"", ""Exento""]
        };

        let catalogos = JSON.parse(localStorage.getItem('ibc_ca");
// memoriaAprendizaje maps a trimmed, upper-cased description to the concept and tax chosen for it.
// escaparHtml turns null or undefined into an empty string and escapes the five HTML-special
// characters; it is applied to every value placed in option or input markup. Concept options are
// selected by comparing names with case and outer spaces ignored, so the catalog name with a
// leading space still matches a suggestion without one. With no argument, no option with a
// non-blank name is selected.
WriteLiteral(@"talogo_productos')) || catalogoBase;
        let memoriaAprendizaje = JSON.parse(localStorage.getItem('ibc_memoria_impuestos')) || {}; 
        
        function actualizarMemoriaLabel() {
            if(document.getElementById('lblMemoria')) 
                document.getElementById('lblMemoria').innerText = Object.keys(memoriaAprendizaje).length;
        }
        actualizarMemoriaLabel();

        // --- 2. AYUDANTES DE UI ---
        function escaparHtml(valor) {
            return String(valor ?? '').replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/""/g, '&quot;').replace(/'/g, '&#39;');
        }

        function generarOpcionesConceptos(seleccionado = """") {
            let selLimpio = seleccionado.trim().toUpperCase();
            let html = '<option value="""">-- Selecciona Catálogo --</option>';
            catalogos.conceptos.forEach(c => { 
                let isSelected = (c.nombre.trim().toUpperCase() === selLimpio) ? 'selected' : '';
                html += `<option value=""${escaparHtml(c.nombre)}"" ${isSelected}>${escaparHtml(c.nombre)}</option>`; 
            });
            return html;
        }

        functi");
// Tax options match only by exact string, so a suggested tax must be spelled as in impuestos to be
// preselected. iluminarCelda adds the highlight classes and removes them 1.5 seconds later. The
// suggestion function builds its key the same way guardarEnMemoria does, so a description saved
// before comes back first, tagged memoria.
WriteLiteral(@"on generarOpcionesImpuestos(seleccionado = """") {
            let html = '<option value="""">-- Impuesto --</option>';
            catalogos.impuestos.forEach(i => { 
                let isSelected = (i === seleccionado) ? 'selected' : '';
                html += `<option value=""${escaparHtml(i)}"" ${isSelected}>${escaparHtml(i)}</option>`; 
            });
            return html;
        }

        function iluminarCelda(elemento) {
            elemento.classList.add('border-success', 'bg-success', 'bg-opacity-10');
            setTimeout(() => elemento.classList.remove('border-success', 'bg-success', 'bg-opacity-10'), 1500);
        }

        // --- 3. LÓGICA DE COINCIDENCIA ---
        function sugerirConceptoInteligente(descripcionExtraida) {
            let desc = descripcionExtraida.toUpperCase().trim();
            
            // Prioridad 1: Memoria guardada
            if (memoriaAprendizaje[desc]) return { ...memoriaAprendizaje[desc], tipo: ""memoria"" };

            // Prioridad 2: Detección por palabras clave
            if (desc.includes(""ESPECIAL"")) {
 ");
// Keywords are tested in order, ESPECIAL before NORMAL, and each takes the first concept whose
// stored name contains the keyword, case-sensitively. For example, a description of "PAQUETE
// ESPECIAL" gets the ESPECIALES concept and its tax. With no hit, both fields are empty strings
// and both selects stay on their placeholder. extraerDatosDelPDF reads only the first chosen file
// and switches the drop zone's icon and title to a working state.
WriteLiteral(@"               let match = catalogos.conceptos.find(c => c.nombre.includes(""ESPECIALES""));
                if (match) return { concepto: match.nombre, impuesto: match.impuesto, tipo: ""auto"" };
            }
            if (desc.includes(""NORMAL"")) {
                let match = catalogos.conceptos.find(c => c.nombre.includes(""NORMAL""));
                if (match) return { concepto: match.nombre, impuesto: match.impuesto, tipo: ""auto"" };
            }

            return { concepto: """", impuesto: """", tipo: ""ninguno"" };
        }

        // --- 4. EXTRACCIÓN REAL DEL PDF (prineLia Format) ---
        async function extraerDatosDelPDF(input) {
            const file = input.files[0];
            if (!file) return;

            const icon = document.getElementById('uploadIcon'); const title = document.getElementById('uploadTitle');
            icon.className = ""bi bi-robot icon-main text-warning""; title.innerText = `Analizando PDF de prineLia...`;

            try {
                const arrayBuffer = aw");
// Pages are read in order. On each page, items are sorted top to bottom by transform[5], the Y
// value, which grows upward. Items whose Y values differ by at most 5 are ordered left to right by
// transform[4]. Each item joins the current line when its Y is within 5 of the previous item's Y.
// For example, items at Y 700, 698 and 690 give two lines, since 690 is 8 below 698. The last line
// of each page is flushed after the loop.
WriteLiteral(@"ait file.arrayBuffer();
                const pdf = await pdfjsLib.getDocument({ data: arrayBuffer }).promise;
                let lineasExtraidas = [];
                let poNumber = """";

                for (let i = 1; i <= pdf.numPages; i++) {
                    const page = await pdf.getPage(i);
                    const textContent = await page.getTextContent();
                    
                    // Ordenar por filas (Y) y luego por columnas (X)
                    let items = textContent.items.sort((a, b) => {
                        if (Math.abs(b.transform[5] - a.transform[5]) > 5) return b.transform[5] - a.transform[5];
                        return a.transform[4] - b.transform[4];
                    });

                    let ultimaY = -1;
                    let lineaActual = [];
                    items.forEach(item => {
                        if (ultimaY === -1 || Math.abs(item.transform[5] - ultimaY) < 5) {
                            lineaActual.push(item.str);
                        } else {
                            procesarLinea(lineaActual.join("" ""));
         ");
// procesarLinea is a function declaration in the same block, so the page loop above can call it;
// it shares poNumber and lineasExtraidas with that loop. A line containing "PO #:" sets poNumber
// to the rest of that line. The regex matches an optional leading NA, a lazy description, MXN, a
// two-decimal unit price, an integer quantity and an ignored total. For example, "NA CAFE MXN
// $1,250.00 3 $3,750.00" yields description CAFE, price 1250.00 once commas are removed, and
// quantity 3.
WriteLiteral(@"                   lineaActual = [item.str];
                        }
                        ultimaY = item.transform[5];
                    });
                    procesarLinea(lineaActual.join("" ""));
                }

                function procesarLinea(texto) {
                    let t = texto.trim();
                    // Detectar PO Number
                    if(t.includes(""PO #:"")) { poNumber = t.replace(""PO #:"", """").trim(); }

                    // REGEX PARA FORMATO PRINELIA:
                    // NA (opcional) -> Descripcion -> MXN -> Precio Unitario -> Cantidad -> Total
                    const regexPrinelia = /^(?:NA\s+)?(.+?)\s+MXN\s+\$?([\d,]+\.\d{2})\s+(\d+)\s+\$?[\d,]+\.\d{2}/i;
                    let match = regexPrinelia.exec(t);
                    if (match) {
                        lineasExtraidas.push({
                            descripcion: match[1].trim(),
                            precio: match[2].replace(/,/g, ''),
                            cantidad: match[3]
                        });
                    }
                }

                if (lineasExtraidas.length > 0) {
                    mostrarTabla(lineasExtraidas, poNumber || file.name);
                    icon.className = ""bi bi-check-circle-fill icon-main text-success""; title.innerText = ""¡Datos extraídos!"";
                } else {
                    Swal.fire(""Aviso"", ""No se detectaron filas de productos automáticamente."", ""warning"");
                    mostrarTabla([], file.name);
                }

            } catch (error) {
                console.error(error);
                Swal.fire(""Error"", ""Error leyendo el PDF."", ""error"");
            } finally { input.value = ''; }
        }

        function mostrarTabla(lineas, poNumber) {
            document.getElementById('panelTabla').style.display = 'block';
            document.getElementById('lblPoDetectada').innerText = ""O.C.: "" + poNumber;
            const tbody = document.getElementById('tbodyContalink');
            tbody.innerHTML = '';

            lineas.forEach(linea => {
                let sugerencia = sugerirConceptoInteligente(linea.descripcion);
                let tr = document.createElement('tr');
                tr.innerHTML = `
                    <td><input type=""number"" class=""form-control text-center"" value=""${escaparHtml(linea.cantidad)}"" step=""any""/></td>
                    <td><select class=""form-select select-concepto border-primary fw-bold text-primary"" onchange=""actualizarImpuestoFila(this)"">${generarOpcionesConceptos(sugerencia.concepto)}</select></td>
                    <td><input type=""text"" class=""form-control desc-input"" value=""${escaparHtml(linea.descripcion)}"" onblur=""guardarEnMemoria(this.closest('tr'))""/></td>
                    <td><input type=""number"" class=""form-control text-end"" value=""${escaparHtml(linea.precio)}"" step=""any""/></td>
                    <td><input type=""number"" class=""form-control text-center"" value="""" placeholder="""" /></td>
                    <td><select class=""form-select select-impuesto fw-bold text-secondary"" onchange=""guardarEnMemoria(this.closest('tr'))"">${generarOpcionesImpuestos(sugerencia.impuesto)}</select></td>
                    <td class=""text-center""><button class=""btn btn-sm btn-outline-danger py-0 px-2"" onclick=""this.closest('tr').remove()""><i class=""bi bi-trash3""></i></button></td>
                `;
                tbody.appendChild(tr);
                if (sugerencia.impuesto) iluminarCelda(tr.querySelector('.select-impuesto'));
            });
        }

        function actualizarImpuestoFila(selectElement) {
            const match = catalogos.conceptos.find(c => c.nombre === selectElement.value);
            if (match) {
                const fila = selectElement.closest('tr');
                const selectImp = fila.querySelector('.select-impuesto');
                selectImp.value = match.impuesto;
                iluminarCelda(selectImp);
                guardarEnMemoria(fila);
            }
        }

        function guardarEnMemoria(fila) {
            const desc = fila.querySelector('.desc-input').value.trim().toUpperCase();
            const imp = fila.querySelector('.select-impuesto').value;
            const con = fila.querySelector('.select-concepto').value;
            if (desc && imp && con) {
                memoriaAprendizaje[desc] = { concepto: con, impuesto: imp };
                localStorage.setItem('ibc_memoria_impuestos', JSON.stringify(memoriaAprendizaje));
                actualizarMemoriaLabel();
            }
        }

        function agregarFilaManual() {
            const tbody = document.getElementById('tbodyContalink');
            let tr = document.createElement('tr');
            tr.innerHTML = `
                <td><input type=""number"" class=""form-control text-center"" value=""1"" /></td>
                <td><select class=""form-select select-concepto border-primary fw-bold text-primary"" onchange=""actualizarImpuestoFila(this)"">${generarOpcionesConceptos()}</select></td>
                <td><input type=""text"" class=""form-control desc-input"" value="""" /></td>
                <td><input type=""number"" class=""form-control text-end"" value=""0.00"" /></td>
                <td><input type=""number"" class=""form-control text-center"" value="""" /></td>
                <td><select class=""form-select select-impuesto fw-bold text-secondary"">${generarOpcionesImpuestos()}</select></td>
                <td class=""text-center""><button class=""btn btn-sm btn-outline-danger py-0 px-2"" onclick=""this.closest('tr').remove()""><i class=""bi bi-trash3""></i></button></td>
            `;
            tbody.appendChild(tr);
        }

        function exportarExcelContalink() {
            const filas = document.querySelectorAll('#tbodyContalink tr');
            const datosParaExcel = [];
            filas.forEach(f => {
                const i = f.querySelectorAll('input, select');
                datosParaExcel.push({ 
                    ""Cantidad"": parseFloat(i[0].value) || 0, 
                    ""Concepto"": i[1].value, 
                    ""Descripción"": i[2].value, 
                    ""Precio"": parseFloat(i[3].value) || 0, 
                    ""Descuento"": i[4].value ? parseFloat(i[4].value) : """", 
                    ""Impuesto"": i[5].value 
                });
            });
            const hoja = XLSX.utils.json_to_sheet(datosParaExcel, { header: [""Cantidad"", ""Concepto"", ""Descripción"", ""Precio"", ""Descuento"", ""Impuesto""] });
            const libro = XLSX.utils.book_new();
            XLSX.utils.book_append_sheet(libro, hoja, ""Factura"");
            XLSX.writeFile(libro, `FACTURA_CONTALINK.xlsx`);
        }

        function procesarCatalogoExcel(input) {
            const file = input.files[0];
            if (!file) return;
            const reader = new FileReader();
            reader.onload = function (e) {
                const workbook = XLSX.read(new Uint8Array(e.target.result), { type: 'array' });
                const sheet = workbook.Sheets[""Productos""] || workbook.Sheets[workbook.SheetNames[0]];
                const json = XLSX.utils.sheet_to_json(sheet, { header: 1 });
                let nuevos = [];
                json.forEach(row => { 
                    if (row[0] && row[0].toString().toUpperCase() !== ""CONCEPTO"") {
                        nuevos.push({ nombre: row[0].toString().trim(), impuesto: ""IVA 8%"" });
                    }
                });
                if (nuevos.length > 0) {
                    catalogos.conceptos = nuevos;
                    localStorage.setItem('ibc_catalogo_productos', JSON.stringify(catalogos));
                    Swal.fire(""Éxito"", ""Catálogo actualizado."", ""success"");
                }
            };
            reader.readAsArrayBuffer(file);
        }
    </script>
");
            }
            );
        }
    }
}
#pragma warning restore 1591
