<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Cariacikhesaplimit.aspx.vb" Inherits="VelreRio.Cariacikhesaplimit" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Cari Açık Hesap Limit</title></head>
<body>
<h3>Cari Açık Hesap Limit</h3>
<p>
Cari kodu: <input id="carikodtex" size="10" />
Cari adı: <input id="cariacktex" size="15" />
Özel kod: <input id="ozkod_select" size="6" list="ozkod1list" />
2: <input id="ozkod2_select" size="6" list="ozkod2list" />
3: <input id="ozkod3_select" size="6" list="ozkod3list" />
4: <input id="ozkod4_select" size="6" list="ozkod4list" />
5: <input id="ozkod5_select" size="6" list="ozkod5list" />
</p>
<p>
Sektör: <select id="sektor_select"><option value="">Tümü</option></select>
Risk limiti: <select id="risklimiti_select"><option value="">Tümü</option><option value="1">Limiti olan</option><option value="0">Limiti sıfır olan</option></select>
En az borç bakiyesi: <input id="caribakiye" size="8" value="0" />
Sayfa boyu: <input id="sayfa" size="4" value="50" />
<button type="button" onclick="getir(0)">Listele</button>
</p>
<p>
<button type="button" onclick="getir(bas - boy())">Önceki</button>
<span id="sayfabilgi"></span>
<button type="button" onclick="getir(bas + boy())">Sonraki</button>
Tümüne limit: <input id="tumlimit" size="8" /> <button type="button" onclick="tumune()">Uygula</button>
<button type="button" onclick="tumunuGuncelle()">Tümünü kaydet</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<h4>Ekstre</h4><div id="ekstre"></div>
<script src="velrerio.js"></script>
<script>
var bas = 0, satirlar = [], ciz = null;
function boy() { return parseInt(V.val('sayfa'), 10) || 50; }
V.call('FirstLoad', '', function (d) {
    var o = V.json(d); if (!o) return;
    for (var n = 1; n <= 5; n++) V.datalist('ozkod' + n + 'list', V.specodes(o._SPECODES, n), function (r) { return r.SPECODE; });
    V.fill('sektor_select', o._SECTORMAIN, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.EXPLANATION); }, 'Tümü');
});
function getir(b) {
    bas = b < 0 ? 0 : b;
    var t = { RowStart: bas, RowEnd: bas + boy() };
    ['carikodtex', 'cariacktex', 'ozkod_select', 'ozkod2_select', 'ozkod3_select', 'ozkod4_select', 'ozkod5_select',
        'sektor_select', 'risklimiti_select', 'caribakiye'].forEach(function (k) { t[k] = V.val(k); });
    V.call('GetAllData', V.tags(t), function (d) {
        var o = V.json(d); if (!o) return;
        satirlar = o.Table || [];
        var toplam = satirlar.length ? satirlar[0].RowCOUNT_ : 0;
        V.$('sayfabilgi').textContent = (bas + 1) + '-' + (bas + satirlar.length) + ' / ' + toplam;
        ciz = V.grid('liste', satirlar,
            ['CARIKOD', 'CARI', 'GenelOrtalamaVade', 'KapandiOrtalamaVade', 'KapanmadiOrtalamaVade', 'topsatistahsilatorani',
                'sonalisveristarihi', 'sonalisveristutari', 'sonodemetarihi', 'sonodemetutari', 'toplamsatistutari', 'toplamtahsilattutari',
                'CARIBAKIYE', 'RISKLIMIT'],
            { edit: ['RISKLIMIT'], size: 8, buttons: islemler });
    });
}
function islemler(r, td) {
    V.button(td, 'Kaydet', function () {
        V.call('kayitonay', V.tags({ CARIREF: r.CARIREF, RISKLIMIT: V.text(r.RISKLIMIT) }), function (d) { V.ok(d); });
    });
    V.button(td, 'Ekstre', function () {
        V.call('Extre', V.tags({ CARIREF: r.CARIREF }), function (d) {
            var o = V.json(d); if (!o) return;
            V.table('ekstre', o.Table, { cols: ['DATE_', 'TRCODE', 'TRANNO', 'DOCODE', 'LINEEXP', 'DEBIT', 'CREDIT', 'AMOUNT', 'CANCELLED'] });
        });
    });
}
function tumune() {
    satirlar.forEach(function (r) { r.RISKLIMIT = V.val('tumlimit'); });
    if (ciz) ciz();
}
function tumunuGuncelle() {
    V.call('TumunuGuncelle', JSON.stringify({ data: satirlar.map(function (r) { return { CARIREF: String(r.CARIREF), RISKLIMIT: V.text(r.RISKLIMIT) }; }) }), function (d) { V.ok(d); });
}
</script>
</body>
</html>
