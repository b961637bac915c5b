// Britevex pages: toolbar dropdowns (a button followed by its .hidden menu) open/close on click and close on an outside click.
(function () {
    'use strict';
    const pares = [...document.querySelectorAll('.relative > button + div.hidden, .relative > button + div.absolute')]
        .map(menu => ({ btn: menu.previousElementSibling, menu }));
    pares.forEach(({ btn, menu }) => btn.addEventListener('click', e => {
        e.stopPropagation();
        pares.forEach(p => { if (p.menu !== menu) p.menu.classList.add('hidden'); });
        menu.classList.toggle('hidden');
    }));
    document.addEventListener('click', e => {
        pares.forEach(({ menu }) => { if (!menu.contains(e.target)) menu.classList.add('hidden'); });
    });
})();
