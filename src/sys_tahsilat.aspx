<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_tahsilat.aspx.vb" Inherits="VelreRio.sys_tahsilat" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Tahsilatlar</title></head>
<body>
<h3>Tahsilatlar</h3>
<p>
<button type="button" onclick="getir()">Yenile</button>
<button type="button" onclick="islem('islenmediyap')">Seçilenleri işlenmedi yap</button>
<button type="button" onclick="islem('sil')">Seçilenleri sil</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
var kayitlar = [];
function getir() {
    V.call('fisyukle', undefined, function (d) {
        var o = V.json(d); if (!o) return;
        kayitlar = (o.TAHSILAT || []).map(function (r) { r.SEC = '0'; return r; });
        V.grid('liste', kayitlar, ['SEC', 'ID', 'DRM', 'FISTIP', 'TIP', 'TARIH_', 'SAAT_', 'LFISNO', 'POSREF', 'ISYR', 'CARIREF', 'UNVAN', 'KKHSP', 'TUTAR'], { edit: ['SEC'], check: ['SEC'] });
    });
}
function islem(tip) {
    var secili = kayitlar.filter(function (r) { return r.SEC === '1'; });
    if (!secili.length) { V.msg('Kayıt seçin'); return; }
    if (tip === 'sil' && !confirm(secili.length + ' kayıt silinsin mi?')) return;
    V.call('fisislem', JSON.stringify({ data: secili.map(function (r) { return { TIP: tip, ID: String(r.ID), CARIREF: V.text(r.CARIREF) }; }) }), function (d) {
        if (V.ok(d)) getir();
    });
}
getir();
</script>
</body>
</html>
