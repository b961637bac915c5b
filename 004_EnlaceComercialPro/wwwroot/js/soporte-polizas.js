// Policy detail: sizes each hours bar (.js-progress-fill) from its aria-valuenow percentage.
(function () {
    'use strict';
    document.querySelectorAll('.js-progress-fill').forEach(el => {
        const pct = Math.max(0, Math.min(100, parseFloat(el.getAttribute('aria-valuenow')) || 0));
        el.style.width = pct + '%';
    });
})();
