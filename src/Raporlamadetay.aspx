<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Raporlamadetay.aspx.vb" Inherits="VelreRio.Raporlamadetay" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Raporlama Detay</title></head>
<body>
<h3>Raporlama Detay</h3>
<div id="bugun"></div>
<p>
İşyeri: <select id="isyeri" multiple size="3"></select>
Kasa: <select id="pos"><option value="">Tümü</option></select>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
var ad = [
    ['1', 'Fiş sayısı (TIP 1,2)'], ['2', 'Satır sayısı'], ['3', 'Toplam miktar'], ['4', 'Satır tutarı toplamı'],
    ['5', 'Kağıt fiş sayısı (PROFILID 1)'], ['5t', 'Kağıt fiş tutarı'],
    ['6', 'Fatura sayısı (PROFILID 2-5)'], ['6t', 'Fatura tutarı'],
    ['7', 'Arşiv sayısı (PROFILID 6-9)'], ['7t', 'Arşiv tutarı'],
    ['gpm', 'TIP 1 fiş sayısı'], ['gpt', 'TIP 1 tutarı'],
    ['gtm', 'TIP 2 fiş sayısı'], ['gtt', 'TIP 2 tutarı'],
    ['gsm', 'TIP 3 fiş sayısı'], ['gst', 'TIP 3 tutarı'],
    ['gim', 'TIP 4,5 fiş sayısı'], ['git', 'TIP 4,5 tutarı'],
    ['tnk', 'Nakit tahsilat'], ['tkk', 'Kredi kartı tahsilat'], ['tvr', 'Veresiye'], ['thv', 'Havale']
];
function getir() {
    V.call('GetAllData', V.tags({
        satistop_isyeri_val: V.selected('isyeri').join(','),
        satistop_pos_val: V.val('pos'),
        satistop_tarih1_val: V.val('tarih1'), satistop_time1_val: V.val('time1'),
        satistop_tarih2_val: V.val('tarih2'), satistop_time2_val: V.val('time2')
    }), function (d) {
        var o = V.json(d); if (!o) return;
        if (o.BUGUN && o.BUGUN.length) V.$('bugun').textContent = o.BUGUN[0].TARIH;
        if (!V.$('isyeri').options.length)
            V.fill('isyeri', o.Table, function (r) { return "'" + V.text(r.ISYR).substring(0, 3) + "'"; }, function (r) { return r.ISYR; });
        if (V.$('pos').options.length < 2)
            V.fill('pos', o.Table1, function (r) { return r.POSREF; }, function (r) { return r.ACK; }, 'Tümü');
        var deger = {};
        (o.Table2 || []).forEach(function (r) { deger[r.TYPE] = r.VALUE; });
        V.table('liste', ad.map(function (a) { return { TYPE: a[0], 'Açıklama': a[1], VALUE: deger[a[0]] }; }));
    });
}
getir();
</script>
</body>
</html>
