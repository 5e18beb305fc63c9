<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SatisRaporu.aspx.vb" Inherits="VelreRio.SatisRaporu" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Satış Raporu</title></head>
<body>
<h3>Satış Raporu</h3>
<p>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
İlk: <input id="topselect" size="4" value="100" />
Sıralama: <select id="turselect"><option value="miktar">Miktar</option><option value="tutar">Tutar</option></select>
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<h4>Satış satırları</h4><div id="detay"></div>
<script src="velrerio.js"></script>
<script>
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
function tarihler() {
    return { tarih1_val: V.val('tarih1'), time1_val: V.val('time1'), tarih2_val: V.val('tarih2'), time2_val: V.val('time2') };
}
function getir() {
    var t = tarihler();
    t.topselect_val = V.val('topselect');
    t.turselect_val = V.val('turselect');
    V.call('GetAllData', V.tags(t), function (d) {
        var o = V.json(d); if (!o) return;
        V.$('detay').innerHTML = '';
        V.table('liste', o.Table, { cols: ['MREF', 'MKOD', 'MACK', 'BIRIM', 'TOPMIKTAR', 'TOPFIYAT'], click: satirlar });
    });
}
function satirlar(r) {
    var t = tarihler();
    t.MREF_val = r.MREF;
    V.call('RowGetAllData', V.tags(t), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('detay', o.Table, { cols: ['TARIH', 'FISNO', 'FISTIP', 'POSACK_', 'ISYR', 'CKOD', 'UNVAN', 'MKOD', 'MACK', 'MIKTAR', 'BIRIM', 'FIYAT'] });
    });
}
</script>
</body>
</html>
