/* The site's lightbox: lightbox('iframe.W.H', url) opens url in a framed box W x H pixels
   (kept inside the window) over a dimmed page. Closed by its button, a click outside or Esc.
   Called from the rows pesquisa-ocorrencia.aspx builds, e.g.
   lightbox('iframe.1280.740', 'ficha-ocorrencia.aspx?ocorrenciaID=...'). */
(function (window, document) {
    var overlay = null;

    function close() {
        if (overlay && overlay.parentNode) overlay.parentNode.removeChild(overlay);
        overlay = null;
        document.removeEventListener('keydown', onKey, false);
    }

    function onKey(e) {
        if (e.key === 'Escape' || e.keyCode === 27) close();
    }

    function lightbox(spec, url) {
        var parts = String(spec || '').split('.');
        var width = parseInt(parts[1], 10) || 800;
        var height = parseInt(parts[2], 10) || 600;
        close();

        overlay = document.createElement('div');
        overlay.className = 'lightbox-fundo';
        overlay.style.cssText = 'position:fixed;left:0;top:0;right:0;bottom:0;z-index:10000;' +
            'background:rgba(0,0,0,0.6);';
        overlay.addEventListener('click', function (e) { if (e.target === overlay) close(); }, false);

        var box = document.createElement('div');
        box.className = 'lightbox-caixa';
        box.style.cssText = 'position:absolute;left:50%;top:50%;background:#fff;' +
            'box-shadow:0 0 12px #000;width:' + width + 'px;height:' + height + 'px;' +
            'max-width:96%;max-height:94%;transform:translate(-50%,-50%);';

        var fechar = document.createElement('a');
        fechar.href = 'javascript:;';
        fechar.className = 'lightbox-fechar';
        fechar.title = 'Fechar';
        fechar.appendChild(document.createTextNode('\u00d7'));
        fechar.style.cssText = 'position:absolute;right:-12px;top:-12px;width:24px;height:24px;' +
            'line-height:22px;text-align:center;border-radius:12px;background:#fff;color:#000;' +
            'font:bold 18px Arial,sans-serif;text-decoration:none;box-shadow:0 0 4px #000;';
        fechar.addEventListener('click', function (e) { e.preventDefault(); close(); }, false);

        var frame = document.createElement('iframe');
        frame.src = url;
        frame.setAttribute('frameborder', '0');
        frame.style.cssText = 'width:100%;height:100%;border:0;display:block;';

        box.appendChild(frame);
        box.appendChild(fechar);
        overlay.appendChild(box);
        document.body.appendChild(overlay);
        document.addEventListener('keydown', onKey, false);
        return false;
    }

    window.lightbox = lightbox;
    window.lightboxClose = close;
})(window, document);

if (typeof (Sys) !== 'undefined' && Sys.Application && Sys.Application.notifyScriptLoaded) Sys.Application.notifyScriptLoaded();
