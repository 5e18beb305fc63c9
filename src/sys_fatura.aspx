<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_fatura.aspx.vb" Inherits="VelreRio.sys_fatura" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Faturalar</title></head>
<body>
<h3>Faturalar</h3>
<p>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
Durum: <select id="drm_select"><option value="">Tümü</option><option value="1">İşlenmiş</option><option value="0">İşlenmemiş</option></select>
Fiş no: <input id="fisnotex" size="10" />
Cari: <input id="caritex" size="15" />
<button type="button" onclick="getir()">Listele</button>
</p>
<p>
<button type="button" onclick="islem('islenmediyap')">Seçilenleri işlenmedi yap</button>
<button type="button" onclick="islem('sil')">Seçilenleri sil</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
var fisler = [];
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
function getir() {
    V.call('fisyukle', V.tags({
        tarih1_val: V.val('tarih1'), time1_val: V.val('time1'), tarih2_val: V.val('tarih2'), time2_val: V.val('time2'),
        drm_select_val: V.val('drm_select'), fisnotex_val: V.val('fisnotex'), caritex_val: V.val('caritex')
    }), function (d) {
        var o = V.json(d); if (!o) return;
        fisler = (o.FATFIS || []).map(function (r) { r.SEC = '0'; return r; });
        V.grid('liste', fisler, ['SEC', 'ID', 'DRM', 'TIP', 'TARIH_', 'SAAT_', 'FISNO', 'POSREF', 'ISYR', 'CKOD', 'UNVAN', 'NETTOT'], { edit: ['SEC'], check: ['SEC'] });
    });
}
function islem(tip) {
    var secili = fisler.filter(function (r) { return r.SEC === '1'; });
    if (!secili.length) { V.msg('Kayıt seçin'); return; }
    if (tip === 'sil' && !confirm(secili.length + ' kayıt silinsin mi?')) return;
    V.call('fisislem', JSON.stringify({ data: secili.map(function (r) { return { TIP: tip, ID: String(r.ID), CARIREF: V.text(r.CARIREF) }; }) }), function (d) {
        if (V.ok(d)) getir();
    });
}
</script>
</body>
</html>
