// Live security monitor (#monSegRoot): clock, feed filters, clear, and a SignalR feed of events.
// No hub is mapped by the server yet; HUB_URL names where the feed is expected (status shows "offline" until then).
(function () {
    'use strict';
    const root = document.getElementById('monSegRoot');
    if (!root) return;
    const HUB_URL = '/hubs/monitoreo-seguridad';
    const $ = id => document.getElementById(id);
    const feed = $('monSegFeed');
    const filtro = { sev: '', tipo: '', ambito: '', texto: '' };

    function esc(s) { return String(s ?? '').replace(/[&<>"']/g, c => ({ '&': '&amp;', '<': '&lt;', '>': '&gt;', '"': '&quot;', "'": '&#39;' }[c])); }
    function reloj() { $('monSegClock').textContent = new Date().toLocaleTimeString('es-MX'); }
    reloj(); setInterval(reloj, 1000);

    function visible(el) {
        const d = el.dataset;
        return (!filtro.sev || d.sev === filtro.sev)
            && (!filtro.tipo || d.tipo === filtro.tipo)
            && (!filtro.ambito || d.ambito === filtro.ambito)
            && (!filtro.texto || el.textContent.toLowerCase().includes(filtro.texto));
    }
    function aplicar() { feed.querySelectorAll('.mon-msg').forEach(el => { el.hidden = !visible(el); }); }
    function agregar(ev) {
        const el = document.createElement('div');
        el.className = 'mon-msg mon-sev-' + (ev.severidad || ev.severity || 'info');
        el.dataset.sev = ev.severidad || ev.severity || 'info';
        el.dataset.tipo = ev.tipo || 'Evento';
        el.dataset.ambito = ev.ambito || '';
        const hora = ev.fechaUtc ? new Date(ev.fechaUtc).toLocaleTimeString('es-MX') : new Date().toLocaleTimeString('es-MX');
        el.innerHTML = `<span class="mon-msg-time">${esc(hora)}</span> <strong>${esc(el.dataset.tipo)}</strong> `
            + `${esc(ev.ip)} ${esc(ev.usuario)} ${esc(ev.path || ev.mensaje)} ${ev.score ? 'score=' + esc(ev.score) : ''}`;
        el.hidden = !visible(el);
        feed.prepend(el);
    }
    function estado(texto, ok) {
        $('monSegStatusText').textContent = texto;
        $('monSegStatusDot').classList.toggle('mon-offline', !ok);
    }

    $('monSegFiltroSev').addEventListener('click', e => {
        const b = e.target.closest('.mon-filtro-radio'); if (!b) return;
        $('monSegFiltroSev').querySelectorAll('.mon-filtro-radio').forEach(x => x.classList.toggle('mon-activo', x === b));
        filtro.sev = b.dataset.value; aplicar();
    });
    $('monSegFiltroTipo').addEventListener('change', e => { filtro.tipo = e.target.value; aplicar(); });
    $('monSegFiltroAmbito').addEventListener('change', e => { filtro.ambito = e.target.value; aplicar(); });
    $('monSegFiltroTexto').addEventListener('input', e => { filtro.texto = e.target.value.trim().toLowerCase(); aplicar(); });
    $('monSegClear').addEventListener('click', e => { e.preventDefault(); feed.innerHTML = ''; });

    if (!window.signalR) { estado('offline', false); return; }
    const conn = new signalR.HubConnectionBuilder().withUrl(HUB_URL).withAutomaticReconnect().build();
    conn.on('evento', agregar);
    conn.onreconnecting(() => estado('reconectando', false));
    conn.onreconnected(() => estado('live', true));
    conn.onclose(() => estado('offline', false));
    conn.start()
        .then(() => {
            estado('live', true);
            const n = parseInt($('monSegHistory').value, 10);
            if (n > 0) conn.invoke('Historial', n).then(l => (l || []).reverse().forEach(agregar)).catch(() => { });
        })
        .catch(() => estado('offline', false));
})();
