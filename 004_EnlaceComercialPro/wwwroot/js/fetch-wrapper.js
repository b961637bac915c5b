// apiCall({ method, url, data }): JSON request with the page's antiforgery token; resolves to the parsed body.
export async function apiCall({ method = 'GET', url, data } = {}) {
    const token = document.querySelector('input[name="__RequestVerificationToken"]')?.value;
    const headers = { 'Accept': 'application/json', 'X-Requested-With': 'XMLHttpRequest' };
    if (token) headers['RequestVerificationToken'] = token;
    const opts = { method, headers, credentials: 'same-origin' };
    if (data !== undefined && method !== 'GET') {
        headers['Content-Type'] = 'application/json';
        opts.body = JSON.stringify(data);
    }
    const resp = await fetch(url, opts);
    if (!resp.ok) throw new Error(`HTTP ${resp.status}`);
    const type = resp.headers.get('Content-Type') || '';
    return type.includes('json') ? resp.json() : resp.text();
}
