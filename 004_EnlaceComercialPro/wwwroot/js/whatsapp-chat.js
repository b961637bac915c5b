// WhatsApp chat (/Crm/WhatsApp): conversation list, history, free text inside the 24 h window, approved
// templates outside it, bot pause/resume, and the panel/modal toggles the markup's buttons call.
// Server endpoints used: api/conversaciones, api/historial, api/responder, api/plantillas, api/plantilla, api/bot.
(function () {
    'use strict';
    const BASE = '/Crm/WhatsApp/api/';
    const $ = id => document.getElementById(id);
    const st = { filtro: 'todos', conversaciones: [], tel: null, mensajes: [], plantillas: [], botPausadoHasta: null, ventana: false };

    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function token() { return document.querySelector('input[name="__RequestVerificationToken"]')?.value || ''; }
    function toggle(id, on) { const el = $(id); if (el) el.classList.toggle('d-none', on === undefined ? !el.classList.contains('d-none') : !on); }
    function modal(id, accion) { const el = $(id); if (el && window.bootstrap) bootstrap.Modal.getOrCreateInstance(el)[accion](); }
    async function getJson(url) {
        const r = await fetch(url, { credentials: 'same-origin' });
        const d = await r.json().catch(() => ({}));
        if (!r.ok || d.ok === false) throw new Error(d.error || `HTTP ${r.status}`);
        return d;
    }
    async function postJson(url, body) {
        const r = await fetch(url, {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json', 'RequestVerificationToken': token() },
            body: JSON.stringify(body)
        });
        return r.json().catch(() => ({ ok: false, error: `HTTP ${r.status}` }));
    }
    function hora(f) { return f ? new Date(f).toLocaleString('es-MX', { dateStyle: 'short', timeStyle: 'short' }) : ''; }
    function sinServicio(nombre) { alert(`${nombre}: este servidor no expone esa operación.`); }

    // ---------------- conversaciones
    async function cargarConversaciones() {
        try {
            const d = await getJson(BASE + 'conversaciones');
            st.conversaciones = d.rows || [];
            $('estado-servicio').className = 'wa-status wa-status-online';
            $('estado-servicio').innerHTML = '<i class="bi bi-circle-fill"></i> En línea';
        } catch {
            st.conversaciones = [];
            $('estado-servicio').innerHTML = '<i class="bi bi-circle-fill"></i> Sin servicio';
        }
        pintarConversaciones();
    }
    function pintarConversaciones() {
        const q = ($('buscarConversacion').value || '').trim().toLowerCase();
        // Only "pendientes" (unread) can be told apart from the list data; the other quick filters show all.
        const rows = st.conversaciones.filter(c => (st.filtro !== 'pendientes' || c.noLeidos > 0)
            && (!q || `${c.contacto} ${c.telefono} ${c.ultimoTexto}`.toLowerCase().includes(q)));
        $('listaConversaciones').innerHTML = rows.length ? rows.map(c => `
            <div class="wa-conv-item${c.telefono === st.tel ? ' active' : ''}" data-tel="${esc(c.telefono)}">
                <div class="wa-conv-name">${esc(c.contacto || c.telefono)}${c.noLeidos ? ` <span class="badge bg-success">${c.noLeidos}</span>` : ''}</div>
                <div class="wa-conv-last text-muted small">${esc(c.ultimoTexto)}</div>
                <div class="wa-conv-time text-muted small">${hora(c.ultimaFecha)}</div>
            </div>`).join('') : '<div class="text-center text-muted py-4">Sin conversaciones</div>';
        $('contadorConversaciones').textContent = `${rows.length} conversaciones`;
    }
    $('listaConversaciones').addEventListener('click', e => {
        const it = e.target.closest('[data-tel]');
        if (it) abrirConversacion(it.dataset.tel);
    });
    $('buscarConversacion').addEventListener('input', pintarConversaciones);
    document.querySelectorAll('.wa-filter-btn[data-filtro]').forEach(b => b.addEventListener('click', () => {
        document.querySelectorAll('.wa-filter-btn').forEach(x => x.classList.toggle('active', x === b));
        st.filtro = b.dataset.filtro;
        pintarConversaciones();
    }));
    $('btnRefrescarLista').addEventListener('click', cargarConversaciones);

    // ---------------- mensajes
    async function abrirConversacion(tel) {
        st.tel = tel;
        const c = st.conversaciones.find(x => x.telefono === tel) || {};
        toggle('chatVacio', false);
        $('chatActivo').classList.remove('d-none');
        $('chatNombre').textContent = c.contacto || tel;
        $('chatTelefono').textContent = tel;
        $('chatAvatar').textContent = (c.contacto || tel).slice(0, 1).toUpperCase();
        pintarConversaciones();
        await cargarHistorial();
    }
    async function cargarHistorial() {
        $('cuerpoMensajes').innerHTML = '<div class="text-center text-muted p-3">Cargando mensajes...</div>';
        try {
            const d = await getJson(BASE + 'historial?telefono=' + encodeURIComponent(st.tel));
            st.mensajes = d.mensajes || [];
            st.ventana = !!d.ventanaAbierta;
            st.botPausadoHasta = d.botPausadoHasta;
            $('chatEstadoBadge').textContent = d.optOut ? 'Baja' : (st.ventana ? 'Ventana 24h abierta' : 'Fuera de ventana');
            toggle('controlesTextoLibre', st.ventana && !d.optOut);
            toggle('controlesBloqueados', !st.ventana && !d.optOut);
            toggle('chatBloqueado', !!d.optOut);
            if (d.optOut) $('chatBloqueadoContenido').textContent = 'El cliente dio de baja los mensajes.';
            pintarBot();
            pintarMensajes(st.mensajes);
        } catch (e) {
            $('cuerpoMensajes').innerHTML = `<div class="text-center text-danger p-3">${esc(e.message)}</div>`;
            toggle('controlesTextoLibre', false);
        }
    }
    function pintarMensajes(lista, resaltar) {
        $('cuerpoMensajes').innerHTML = lista.map(m => {
            let txt = esc(m.texto);
            if (resaltar) txt = txt.replace(new RegExp(resaltar.replace(/[.*+?^${}()|[\]\\]/g, '\\$&'), 'gi'), s => `<mark>${s}</mark>`);
            return `<div class="wa-msg ${m.direccion === 'I' ? 'wa-msg-in' : 'wa-msg-out'}"><div class="wa-msg-text">${txt}</div><div class="wa-msg-time">${hora(m.fechaCreacion)}</div></div>`;
        }).join('') || '<div class="text-center text-muted p-3">Sin mensajes</div>';
        scrollToBottom(true);
    }
    function pintarBot() {
        const pausado = st.botPausadoHasta && new Date(st.botPausadoHasta) > new Date();
        $('btnToggleBot').innerHTML = pausado ? '<i class="bi bi-robot"></i> Reanudar bot' : '<i class="bi bi-robot"></i> Pausar bot';
    }
    function scrollToBottom(forzar) {
        const c = $('cuerpoMensajes');
        if (forzar || c.scrollHeight - c.scrollTop - c.clientHeight < 80) c.scrollTop = c.scrollHeight;
        toggle('scrollAbajoWrapper', false);
    }
    $('cuerpoMensajes').addEventListener('scroll', () => {
        const c = $('cuerpoMensajes');
        toggle('scrollAbajoWrapper', c.scrollHeight - c.scrollTop - c.clientHeight > 200);
    });

    async function enviarMensaje() {
        const input = $('mensajeInput');
        const texto = input.value.trim();
        if (!st.tel || !texto) return;
        const d = await postJson(BASE + 'responder', { telefono: st.tel, texto });
        if (!d.ok) { alert(d.error || 'No se pudo enviar.'); if (d.requierePlantilla) toggleTemplates(true); return; }
        input.value = '';
        await cargarHistorial();
    }
    $('mensajeInput').addEventListener('keydown', e => {
        if (e.key === 'Enter' && !e.shiftKey) { e.preventDefault(); enviarMensaje(); }
    });

    // ---------------- plantillas
    async function toggleTemplates(mostrar) {
        toggle('templatePicker', mostrar === true ? true : undefined);
        if (st.plantillas.length) return;
        try {
            const d = await getJson(BASE + 'plantillas');
            st.plantillas = d.rows || [];
        } catch { st.plantillas = []; }
        $('templateSelect').innerHTML = '<option value="">-- Elegir plantilla --</option>'
            + st.plantillas.map((p, i) => `<option value="${i}">${esc(p.nombre)} (${esc(p.idioma)})</option>`).join('');
    }
    function plantillaActual() { const v = $('templateSelect').value; return v === '' ? null : st.plantillas[+v]; }
    function onTemplateChange() {
        const p = plantillaActual();
        const n = p ? p.numParametros : 0;
        $('templateParams').innerHTML = Array.from({ length: n }, (_, i) =>
            `<input type="text" class="form-control form-control-sm mb-1" data-param="${i}" placeholder="{{${i + 1}}}">`).join('');
        $('templatePreview').textContent = p ? (p.cuerpo || '') : '';
        $('btnEnviarTemplate').disabled = !p;
    }
    async function enviarTemplate() {
        const p = plantillaActual();
        if (!p || !st.tel) return;
        const parametros = [...$('templateParams').querySelectorAll('[data-param]')].map(i => i.value.trim());
        const d = await postJson(BASE + 'plantilla', { telefono: st.tel, nombre: p.nombre, idioma: p.idioma, parametros });
        if (!d.ok) { alert(d.error || 'No se pudo enviar la plantilla.'); return; }
        toggle('templatePicker', false);
        await cargarHistorial();
    }

    // ---------------- acciones
    async function toggleBot() {
        if (!st.tel) return;
        const pausado = st.botPausadoHasta && new Date(st.botPausadoHasta) > new Date();
        const d = await postJson(BASE + 'bot', { telefono: st.tel, pausar: !pausado });
        if (!d.ok) { alert(d.error || 'No se pudo cambiar el bot.'); return; }
        st.botPausadoHasta = d.botPausadoHasta;
        pintarBot();
    }
    function toggleBuscarMensajes() {
        toggle('panelBuscarMensajes');
        if ($('panelBuscarMensajes').classList.contains('d-none')) pintarMensajes(st.mensajes);
    }
    function buscarEnMensajes() {
        const q = $('buscarEnConversacion').value.trim();
        pintarMensajes(q ? st.mensajes.filter(m => (m.texto || '').toLowerCase().includes(q.toLowerCase())) : st.mensajes, q);
    }
    $('buscarEnConversacion').addEventListener('keydown', e => { if (e.key === 'Enter') buscarEnMensajes(); });

    // ---------------- emojis
    const EMOJIS = '😀 😁 😂 😊 😉 😍 😎 🤔 😅 🙏 👍 👌 👋 👏 💪 🙌 ✅ ❌ ⚠️ 📦 🚚 💳 💰 📄 📎 📞 📅 ⏰ ❤️ 🎉'.split(' ');
    function toggleEmojiPicker() {
        toggle('emojiPicker');
        if (!$('emojiGrid').children.length)
            $('emojiGrid').innerHTML = EMOJIS.map(e => `<button type="button" class="btn btn-sm btn-light" data-emoji="${e}">${e}</button>`).join('');
    }
    $('emojiGrid').addEventListener('click', e => {
        const b = e.target.closest('[data-emoji]'); if (!b) return;
        $('mensajeInput').value += b.dataset.emoji;
        $('mensajeInput').focus();
    });
    function toggleQuickPrompts() { toggleTemplates(); }

    // ---------------- nueva conversación (plantilla al número nuevo)
    function verificarEnWhatsApp() {
        const tel = $('nuevoTelefono').value.replace(/\D/g, '');
        const ok = tel.length >= 8;
        const r = $('verificarResultado');
        r.classList.remove('d-none');
        r.className = ok ? 'mt-1 small text-success' : 'mt-1 small text-danger';
        r.textContent = ok ? `Número ${tel} con formato válido.` : 'Número inválido.';
        return ok ? tel : null;
    }
    async function crearNuevaConversacion() {
        const tel = verificarEnWhatsApp();
        const texto = $('nuevoMensaje').value.trim();
        if (!tel || !texto) return;
        const d = await postJson(BASE + 'responder', { telefono: tel, texto });
        if (!d.ok) { alert(d.error || 'No se pudo enviar.'); return; }
        modal('modalNuevoChat', 'hide');
        await cargarConversaciones();
        abrirConversacion(tel);
    }

    // ---------------- paneles y modales sin operación en el servidor
    function toggleAcciones() { toggle('panelAcciones'); }
    function toggleLeadPanel() { toggle('panelLead'); }
    function verDetalleConversacion() { toggleLeadPanel(); }
    function cargarHistorialAcciones() { toggle('historialAcciones', true); $('historialContenido').textContent = 'Sin acciones registradas.'; }
    function abrirModalReasignar() { $('reasignarTelefono').value = st.tel || ''; modal('modalReasignar', 'show'); }
    function abrirModalAdjuntarArchivo() { modal('modalAdjuntarArchivo', 'show'); }
    function abrirModalConvertirCliente() { $('convertirTelefono').value = st.tel || ''; $('crearTelefonoCliente').value = st.tel || ''; modal('modalConvertirCliente', 'show'); }
    function seleccionarArchivo() { $('archivoInput').click(); }
    function enviarArchivo(input) { input.value = ''; sinServicio('Enviar archivo'); }
    function agregarFilaProductoCot() {
        const tb = $('cotWaProductosBody');
        const tr = document.createElement('tr');
        tr.innerHTML = '<td><input class="form-control form-control-sm"></td><td><input class="form-control form-control-sm"></td>'
            + '<td><input type="number" min="1" value="1" class="form-control form-control-sm"></td>'
            + '<td><button type="button" class="btn btn-sm btn-outline-danger" data-quitar>&times;</button></td>';
        tb.appendChild(tr);
        $('cotWaCountProductos').textContent = `${tb.rows.length} productos`;
    }
    $('cotWaProductosBody')?.addEventListener('click', e => {
        if (!e.target.closest('[data-quitar]')) return;
        e.target.closest('tr').remove();
        $('cotWaCountProductos').textContent = `${$('cotWaProductosBody').rows.length} productos`;
    });
    async function cerrarConversacionConfirm() {
        if (!st.tel || !confirm('¿Dar de baja este contacto? Ya no recibirá mensajes.')) return;
        const d = await postJson(BASE + 'optout', { telefono: st.tel });
        if (!d.ok) { alert(d.error || 'No se pudo cerrar.'); return; }
        await cargarHistorial();
    }

    Object.assign(window, {
        verDetalleConversacion, toggleAcciones, toggleBot, abrirModalReasignar, cerrarConversacionConfirm,
        toggleBuscarMensajes, accionConsola: () => sinServicio('Consola técnica'), buscarEnMensajes, scrollToBottom,
        toggleTemplates, abrirModalAdjuntarArchivo, onTemplateChange, enviarTemplate, toggleQuickPrompts,
        toggleEmojiPicker, seleccionarArchivo, enviarMensaje, enviarArchivo, abrirModalConvertirCliente,
        toggleLeadPanel, cargarHistorialAcciones, verificarEnWhatsApp, crearNuevaConversacion,
        guardarSolicitudCreditoWa: () => sinServicio('Solicitud de crédito'),
        confirmarReasignacion: () => sinServicio('Reasignar responsable'),
        confirmarAdjuntarArchivo: () => sinServicio('Adjuntar archivo'),
        buscarClienteWa: () => sinServicio('Buscar cliente'),
        crearClienteYVincular: () => sinServicio('Crear cliente'),
        agregarFilaProductoCot,
        crearCotizacionDesdeWa: () => sinServicio('Cotización')
    });
    cargarConversaciones();
})();
