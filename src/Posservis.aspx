<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Posservis.aspx.vb" Inherits="VelreRio.Posservis" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>POS Servis</title></head>
<body>
<h3>POS Servis</h3>
<p>Servis durumu: <span id="durum"></span>
<button type="button" onclick="durum()">Kontrol et</button>
<button type="button" onclick="yeniden()">Servisi yeniden başlat</button></p>
<div id="mesaj"></div>
<div id="poslar"></div>
<p>
<button type="button" onclick="guncelle()">Seçili kasalar için güncelleme hazırla</button>
<progress id="ilerleme" max="100" value="0"></progress> <span id="ilerlemetext"></span>
</p>
<fieldset><legend>Güncelleme kontrol ayarları</legend>
<button type="button" onclick="kontrolOku()">Oku</button>
<button type="button" onclick="kontrolYaz()">Kaydet</button><br />
<textarea id="kontroljson" rows="8" cols="80"></textarea>
</fieldset>
<script src="velrerio.js"></script>
<script>
var poslar = [];
V.call('GetPosList', undefined, function (d) {
    var o = V.json(d); if (!o) return;
    poslar = (o.Table || []).map(function (r) { r.SEC = '0'; return r; });
    V.grid('poslar', poslar, ['SEC', 'POSREF', 'ACK', 'ACTIVE'], {
        edit: ['SEC'], check: ['SEC'],
        buttons: function (r, td) {
            V.button(td, 'Perakende aktar', function () {
                V.call('Perakendeaktar', String(r.POSREF), function (d) { V.msg(d === 'ok' ? 'Kasa ' + r.POSREF + ': aktarıldı' : V.text(d)); });
            });
        }
    });
});
function durum() { V.call('serviskontrolGEt', '', function (d) { V.$('durum').textContent = V.text(d); }); }
function yeniden() { V.call('ServisRestarter', '', function () { V.msg('Yeniden başlatma gönderildi'); }); }
function guncelle() {
    var secili = poslar.filter(function (p) { return p.SEC === '1'; }).map(function (p) { return p.POSREF; });
    if (!secili.length) { V.msg('Kasa seçin'); return; }
    V.$('ilerleme').value = 0; V.$('ilerlemetext').textContent = '';
    V.call('GuncellemeStart', secili.join(','), function () {
        var n = 0;
        var t = setInterval(function () {
            V.call('GEtprogressvalue', '', function (d) {
                var p = V.text(d).split('-');
                var ok = p.length > 2 && p[p.length - 1] === 'ok';
                V.$('ilerleme').value = parseFloat(p[0]) || 0;
                V.$('ilerlemetext').textContent = p.slice(1, p.length - 1).join('-');
                if (ok) { clearInterval(t); V.$('ilerleme').value = 100; V.msg('Güncelleme hazır'); }
                else if (++n > 600) { clearInterval(t); V.msg('Güncelleme yanıt vermedi'); }
            });
        }, 1000);
    });
}
function kontrolOku() {
    V.$('kontroljson').value = '';
    V.call('GuncellemeKontrolJson', '', function () {
        var n = 0;
        var t = setInterval(function () {
            V.call('GuncellemeKontrolJsonGEt', '', function (d) {
                if (d) { clearInterval(t); V.$('kontroljson').value = d; V.msg(''); }
                else if (++n > 30) { clearInterval(t); V.msg('Servis yanıt vermedi'); }
            });
        }, 1000);
    });
}
function kontrolYaz() {
    var j = V.val('kontroljson');
    try { JSON.parse(j); } catch (e) { V.msg('Geçersiz JSON'); return; }
    V.call('GuncellemeKontrolJsonSEt', j, function (d) { V.ok(d); });
}
durum();
</script>
</body>
</html>
