<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="bankatoplamrapor.aspx.vb" Inherits="VelreRio.bankatoplamrapor" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Banka Toplam Raporu</title></head>
<body>
<h3>Banka Toplam Raporu</h3>
<p>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<h4>Kasa ve hesap bazında</h4><div id="kasa"></div>
<h4>Banka bazında</h4><div id="banka"></div>
<script src="velrerio.js"></script>
<script>
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
function getir() {
    V.call('GetAllData', V.tags({
        satistop_tarih1_val: V.val('tarih1'), satistop_time1_val: V.val('time1'),
        satistop_tarih2_val: V.val('tarih2'), satistop_time2_val: V.val('time2')
    }), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('kasa', o.Table, { cols: ['POSREF', 'POSACK', 'BANKA', 'BANKAHESAPTIP', 'TUTAR'] });
        V.table('banka', o.Table1, { cols: ['BANKA', 'BANKAHESAPTIP', 'TUTAR'] });
    });
}
</script>
</body>
</html>
