<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="AnaSayfa.aspx.vb" Inherits="VelreRio.AnaSayfa" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Ana Sayfa</title></head>
<body>
<h3>Ana Sayfa</h3>
<div id="bugun"></div>
<p>
Yıl: <input id="genel_tarihyil" size="5" />
İşyeri: <select id="genel_isyeri" multiple size="3"></select>
Tarih: <input id="tarih1_val" size="10" placeholder="gg.aa.yyyy" />
Günlük işyeri: <select id="gunluk_isyeri" multiple size="3"></select>
<button type="button" onclick="getir()">Getir</button>
</p>
<div id="mesaj"></div>
<h4>Aylık satışlar (kasa bazında)</h4><div id="genel"></div>
<h4>Günlük satışlar</h4><div id="gunluk"></div>
<h4>Aylık miktarlar</h4><div id="miktar"></div>
<script src="velrerio.js"></script>
<script>
var DataRefres = <%= DataRefres %>;
V.$('genel_tarihyil').value = new Date().getFullYear();
V.$('tarih1_val').value = V.today();
function getir() {
    V.call('GetAllData', V.tags({
        genel_isyeri: V.selected('genel_isyeri').join(','),
        genel_tarihyil: V.val('genel_tarihyil'),
        tarih1_val: V.val('tarih1_val'),
        gunluk_isyeri: V.selected('gunluk_isyeri').join(',')
    }), function (d) {
        var o = V.json(d); if (!o) return;
        if (o.BUGUN && o.BUGUN.length) V.$('bugun').textContent = o.BUGUN[0].TARIH;
        ['genel_isyeri', 'gunluk_isyeri'].forEach(function (id) {
            if (!V.$(id).options.length) V.fill(id, o.Table, function (r) { return "'" + r.ISYR.substring(0, 3) + "'"; }, function (r) { return r.ISYR; });
        });
        var c = ['MONTH', 'POSREF', 'POS', 'FISCOUNT', 'NETTOT', 'TARIH'];
        V.table('genel', o.Table2, { cols: c });
        V.table('gunluk', o.Table3, { cols: c });
        V.table('miktar', o.FATDETAY, { cols: ['MONTH', 'POSREF', 'POS', 'MIKTARTOPLAM'] });
    });
}
getir();
if (DataRefres > 0) setInterval(getir, DataRefres);
</script>
</body>
</html>
