<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="fiyatdegisimrapor.aspx.vb" Inherits="VelreRio.Fiyatdegisimrapor" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Fiyat Değişim Raporu</title></head>
<body>
<h3>Fiyat Değişim Raporu</h3>
<p>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
</p>
<p>
Grup kodu: <input id="grup_select" size="8" list="gruplist" />
Özel kod: <input id="ozkod1_select" size="6" list="ozkodlist" /> 2: <input id="ozkod2_select" size="6" list="ozkodlist" />
3: <input id="ozkod3_select" size="6" list="ozkodlist" /> 4: <input id="ozkod4_select" size="6" list="ozkodlist" />
5: <input id="ozkod5_select" size="6" list="ozkodlist" />
</p>
<p>
Barkod: <input id="barkodtex" size="13" />
Stok kodu: <input id="stokkodtext" size="10" />
Stok adı: <input id="stokacktex" size="15" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
V.call('FirstLoad', '', function (d) {
    var o = V.json(d); if (!o) return;
    var kod = o.Table1 || [];
    V.datalist('gruplist', kod.filter(function (r) { return r.CODETYPE == 4; }), function (r) { return r.SPECODE; });
    V.datalist('ozkodlist', kod.filter(function (r) { return r.CODETYPE == 1; }), function (r) { return r.SPECODE; });
});
function getir() {
    var t = {
        tarih1_val: V.val('tarih1'), time1_val: V.val('time1'), tarih2_val: V.val('tarih2'), time2_val: V.val('time2'),
        grup_select_val: V.val('grup_select')
    };
    for (var i = 1; i <= 5; i++) t['ozkod' + i + '_select_val'] = V.val('ozkod' + i + '_select');
    ['barkodtex', 'stokkodtext', 'stokacktex'].forEach(function (k) { t[k + '_val'] = V.val(k); });
    V.call('GetAllData', V.tags(t), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('liste', o.Table, { cols: ['TARIH', 'MKOD', 'MACK', 'BIRIM', 'ALFIYAT', 'KARORAN', 'SATFIYAT', 'SATFIYATESKI', 'KULADI', 'FISTUR', 'FISNO'] });
    });
}
</script>
</body>
</html>
