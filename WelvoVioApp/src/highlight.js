// Markiert die Suchbegriffe in der Vorschauseite und springt zwischen den Markierungen
// (PreviewPane: fpHighlight nach dem Laden, fpNext/fpPrev für F3 bzw. die Pfeilknöpfe, fpCount).
(function () {
    let marks = [];
    let current = -1;

    // Zeigt die Markierung i (rundum gezählt) als aktuelle und liefert ihre Nummer ab 1.
    function show(i) {
        if (marks.length === 0) return 0;
        if (current >= 0) marks[current].classList.remove('fp-current');
        current = (i + marks.length) % marks.length;
        marks[current].classList.add('fp-current');
        marks[current].scrollIntoView({ block: 'center' });
        return current + 1;
    }

    // Markiert jedes Vorkommen eines Begriffs (ohne Groß-/Kleinschreibung) und liefert die Anzahl.
    window.fpHighlight = function (tokens) {
        const words = (tokens || []).filter(t => t && t.trim())
            .sort((a, b) => b.length - a.length)
            .map(t => t.replace(/[.*+?^${}()|[\]\\]/g, '\\$&'));
        marks = [];
        current = -1;
        if (words.length === 0 || !document.body) return 0;
        const style = document.createElement('style');
        style.textContent = 'mark.fp-hit{background:#ffe45c;color:inherit}mark.fp-hit.fp-current{background:#ff9632}';
        document.head.appendChild(style);
        const pattern = new RegExp(words.join('|'), 'gi');
        const walker = document.createTreeWalker(document.body, NodeFilter.SHOW_TEXT, {
            acceptNode: n => n.parentNode.closest('script,style,textarea')
                ? NodeFilter.FILTER_REJECT : NodeFilter.FILTER_ACCEPT
        });
        const nodes = [];
        while (walker.nextNode()) nodes.push(walker.currentNode);
        for (const node of nodes) {
            const text = node.nodeValue;
            const parts = document.createDocumentFragment();
            let last = 0;
            for (const m of text.matchAll(pattern)) {
                parts.append(text.slice(last, m.index));
                const mark = document.createElement('mark');
                mark.className = 'fp-hit';
                mark.textContent = m[0];
                parts.append(mark);
                marks.push(mark);
                last = m.index + m[0].length;
            }
            if (last > 0) {
                parts.append(text.slice(last));
                node.replaceWith(parts);
            }
        }
        show(0);
        return marks.length;
    };

    window.fpNext = () => show(current + 1);
    window.fpPrev = () => show(current - 1);
    window.fpCount = () => marks.length;
})();
