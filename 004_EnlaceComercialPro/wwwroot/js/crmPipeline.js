// Leads list (/Crm/Pipeline/leads): filters by estatus/text and lists /Crm/Pipeline/api/listar.
(function () {
    'use strict';
    const { esc, money, fecha, getJson } = window.CrmBase;
    const ancla = document.querySelector('input[name="__RequestVerificationToken"]');
    const root = document.createElement('div');
    root.className = 'crm-leads';
    root.innerHTML = `<div class="crm-filtros">
            <input type="search" class="form-control form-control-sm" data-f="texto" placeholder="Buscar prospecto..." />
            <select class="form-select form-select-sm" data-f="estatus">
                <option value="">Todos</option>
            </select>
        </div>
        <div class="table-responsive"><table class="table table-sm table-hover crm-tabla">
            <thead><tr><th>Nombre</th><th>Empresa</th><th>Correo</th><th>Teléfono</th><th>Estatus</th><th>Asignado</th><th>Score</th><th>Valor</th><th>Registro</th></tr></thead>
            <tbody></tbody></table></div>`;
    (ancla?.parentNode || document.querySelector('main') || document.body).insertBefore(root, ancla || null);
    const texto = root.querySelector('[data-f="texto"]');
    const estatus = root.querySelector('[data-f="estatus"]');
    const tbody = root.querySelector('tbody');
    let timer = null;

    async function cargar() {
        const qs = new URLSearchParams();
        if (estatus.value) qs.set('estatus', estatus.value);
        if (texto.value.trim()) qs.set('texto', texto.value.trim());
        try {
            const data = await getJson('/Crm/Pipeline/api/listar?' + qs);
            const rows = data.rows || [];
            if (!estatus.value) {
                const vistos = new Set([...estatus.options].map(o => o.value));
                rows.forEach(p => { if (p.estatus && !vistos.has(p.estatus)) { vistos.add(p.estatus); estatus.add(new Option(p.estatus, p.estatus)); } });
            }
            tbody.innerHTML = rows.length ? rows.map(p => `<tr>
                <td>${esc(p.nombre)}</td><td>${esc(p.empresa)}</td><td>${esc(p.correo)}</td><td>${esc(p.telefono)}</td>
                <td>${esc(p.estatus)}</td><td>${esc(p.asignadoA)}</td><td>${esc(p.scoreLead)}</td>
                <td>${money(p.valorEstimado)}</td><td>${fecha(p.fechaRegistro)}</td></tr>`).join('')
                : '<tr><td colspan="9" class="text-muted">Sin prospectos.</td></tr>';
        } catch (e) {
            tbody.innerHTML = `<tr><td colspan="9" class="text-danger">${esc(e.message)}</td></tr>`;
        }
    }
    texto.addEventListener('input', () => { clearTimeout(timer); timer = setTimeout(cargar, 300); });
    estatus.addEventListener('change', cargar);
    cargar();
})();
