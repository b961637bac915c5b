// TMS freight quotes page: panel menu, "Nueva Cotización" form (POST /api/fletes/cotizar), session quote table,
// and the copy / export helpers the toolbar buttons call (openCreateModal, copyTableToClipboard, exportData).
(function () {
    'use strict';
    const lista = document.getElementById('quotes-list');
    if (!lista) return;
    const msg = document.getElementById('submit-msg');
    const cotizaciones = [];
    let vehiculos = [];

    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function money(v) { return Number(v || 0).toLocaleString('es-MX', { style: 'currency', currency: 'MXN' }); }
    function token() { return document.querySelector('meta[name="csrf-token"]')?.getAttribute('content') || ''; }

    function pintar() {
        lista.innerHTML = cotizaciones.length
            ? `<table class="table table-sm quotes-table"><thead><tr><th>Folio</th><th>Origen</th><th>Destino</th><th>Vehículo</th><th>Km</th><th>Tiempo</th><th>Peajes</th><th>Total</th></tr></thead><tbody>`
              + cotizaciones.map(c => `<tr><td>${esc(c.cotizacionId)}</td><td>${esc(c.origen)}</td><td>${esc(c.destino)}</td><td>${esc(c.vehiculo)}</td>`
              + `<td>${esc(c.distanciaKm)}</td><td>${esc(c.tiempo)}</td><td>${money(c.peajeTotal)}</td><td>${money(c.total)}</td></tr>`).join('')
              + '</tbody></table>'
            : '<table class="table table-sm quotes-table"><tbody><tr><td class="text-muted">Sin cotizaciones en esta sesión.</td></tr></tbody></table>';
    }

    // panel menu
    const trigger = document.getElementById('panel-display-container');
    const menu = document.getElementById('panel-options-menu');
    trigger?.addEventListener('click', e => {
        const li = e.target.closest('li[data-panel]');
        if (li) {
            menu.querySelectorAll('li').forEach(x => x.classList.toggle('active', x === li));
            document.getElementById('panel-trigger').textContent = li.textContent;
        }
        menu.style.display = menu.style.display === 'none' ? 'block' : 'none';
    });

    // create form
    const form = document.createElement('form');
    form.className = 'tms-quote-form card card-body mt-2';
    form.hidden = true;
    form.innerHTML = `<div class="row g-2">
        <div class="col-md-4"><label class="form-label">Origen</label><input name="origen" class="form-control form-control-sm" list="tms-ciudades" required></div>
        <div class="col-md-4"><label class="form-label">Destino</label><input name="destino" class="form-control form-control-sm" list="tms-ciudades" required></div>
        <div class="col-md-4"><label class="form-label">Vehículo</label><select name="vehiculo" class="form-select form-select-sm"></select></div>
        <div class="col-md-3"><label class="form-check-label"><input type="checkbox" name="idaYVuelta" class="form-check-input"> Ida y vuelta</label></div>
        <div class="col-md-3"><label class="form-label">Margen %</label><input name="margenPct" type="number" min="0" max="200" class="form-control form-control-sm"></div>
        <div class="col-md-6 d-flex align-items-end gap-2"><button type="submit" class="btn btn-sm btn-primary">Cotizar</button><button type="button" class="btn btn-sm btn-light border" data-cancel>Cancelar</button></div>
        </div><datalist id="tms-ciudades"></datalist>`;
    lista.before(form);
    const ciudades = new Map();
    let timer = null;
    form.addEventListener('input', e => {
        if (e.target.name !== 'origen' && e.target.name !== 'destino') return;
        const q = e.target.value.trim();
        clearTimeout(timer);
        if (q.length < 3 || ciudades.has(q)) return;
        timer = setTimeout(async () => {
            const r = await fetch('/api/fletes/buscar-ciudad?q=' + encodeURIComponent(q), { credentials: 'same-origin' });
            const l = r.ok ? await r.json() : [];
            const dl = form.querySelector('#tms-ciudades');
            dl.innerHTML = '';
            l.forEach(c => { const k = `${c.ciudad}, ${c.estado}`; ciudades.set(k, c); dl.append(new Option(k, k)); });
        }, 300);
    });
    form.querySelector('[data-cancel]').addEventListener('click', () => { form.hidden = true; });
    form.addEventListener('submit', async e => {
        e.preventDefault();
        const o = ciudades.get(form.origen.value), d = ciudades.get(form.destino.value);
        if (!o || !d) { msg.textContent = 'Elige origen y destino de la lista'; return; }
        msg.textContent = 'Cotizando...';
        const body = {
            estadoOrigen: o.estadoCodigo, ciudadOrigen: o.ciudad, estadoDestino: d.estadoCodigo, ciudadDestino: d.ciudad,
            vehiculo: parseInt(form.vehiculo.value, 10), idaYVuelta: form.idaYVuelta.checked,
            margenPct: form.margenPct.value ? parseFloat(form.margenPct.value) : null
        };
        const r = await fetch('/api/fletes/cotizar', {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify(body)
        });
        const res = await r.json().catch(() => ({}));
        if (!r.ok || !res.ok) { msg.textContent = res.error || 'No se pudo cotizar'; return; }
        cotizaciones.unshift(res);
        pintar();
        form.hidden = true;
        msg.textContent = 'Cotización ' + res.cotizacionId;
    });

    window.openCreateModal = async function () {
        if (!vehiculos.length) {
            const r = await fetch('/api/fletes/vehiculos', { credentials: 'same-origin' });
            vehiculos = r.ok ? await r.json() : [];
            form.vehiculo.innerHTML = vehiculos.map(v => `<option value="${v.codigo}">${esc(v.nombre)}</option>`).join('');
        }
        form.hidden = false;
        form.origen.focus();
    };
    function filasDe(selector) {
        const t = document.querySelector(selector);
        return t ? [...t.rows].map(r => [...r.cells].map(c => c.textContent.trim())) : [];
    }
    window.copyTableToClipboard = function (nombre) {
        const filas = filasDe('.' + nombre + '-table');
        navigator.clipboard?.writeText(filas.map(f => f.join('\t')).join('\n'));
        msg.textContent = 'Tabla copiada';
    };
    window.exportData = function (nombre, selector) {
        const filas = filasDe(selector);
        if (window.XLSX) {
            const wb = XLSX.utils.book_new();
            XLSX.utils.book_append_sheet(wb, XLSX.utils.aoa_to_sheet(filas), nombre.slice(0, 31));
            XLSX.writeFile(wb, nombre + '.xlsx');
            return;
        }
        const csv = filas.map(f => f.map(v => '"' + v.replace(/"/g, '""') + '"').join(',')).join('\r\n');
        const a = document.createElement('a');
        a.href = URL.createObjectURL(new Blob(['\ufeff' + csv], { type: 'text/csv;charset=utf-8' }));
        a.download = nombre + '.csv';
        a.click();
    };
    pintar();
})();
