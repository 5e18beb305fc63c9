<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="veresiyelimit.aspx.vb" Inherits="VelreRio.veresiyelimit" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Veresiye Limit Talepleri</title></head>
<body>
<h3>Veresiye Limit Talepleri</h3>
<p>Kullanıcı: <input id="KULLANICI" size="10" value="ADMIN" />
<button type="button" onclick="yukle()">Yenile</button></p>
<div id="mesaj"></div>
<div id="talepler"></div>
<fieldset><legend>Yeni talep</legend>
Cari ara: <input id="cariaramatex" size="20" />
<button type="button" onclick="cariAra()">Ara</button>
<div id="cariler"></div>
</fieldset>
<script src="velrerio.js"></script>
<script>
var talepler = [];
function yukle() {
    V.call('veresiyeyukle', '', function (d) {
        var o = V.json(d); if (!o) return;
        talepler = o.Table || [];
        V.grid('talepler', talepler,
            ['ID', 'DRM', 'TARIH', 'POS', 'KASIYER', 'KULLANICI', 'CARIKOD', 'CARI', 'VERESIYELIMIT', 'ALISVERISLIMITI',
                'GenelOrtalamaVade', 'KapandiOrtalamaVade', 'KapanmadiOrtalamaVade', 'topsatistahsilatorani',
                'sonalisveristarihi', 'sonalisveristutari', 'sonodemetarihi', 'sonodemetutari', 'CARIBAKIYE', 'TALEPTUTAR'],
            {
                edit: ['TALEPTUTAR'], size: 8,
                buttons: function (r, td) {
                    V.button(td, 'Onayla', function () { karar(r, '1'); });
                    V.button(td, 'Reddet', function () { karar(r, '2'); });
                    V.button(td, 'Sil', function () {
                        if (!confirm('Talep silinsin mi?')) return;
                        V.call('kayitsil', String(r.ID), function (d) { if (V.ok(d)) yukle(); });
                    });
                }
            });
    });
}
function karar(r, onayvalue) {
    V.call('kayitonay', V.tags({
        ID: r.ID, onayvalue: onayvalue, KULLANICI: V.val('KULLANICI'), TALEPTUTAR: V.text(r.TALEPTUTAR), CARIREF: r.CARIREF
    }), function (d) { if (V.ok(d)) yukle(); });
}
function cariAra() {
    V.call('carikartlar', V.tags({ cariaramatex: V.val('cariaramatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.grid('cariler', o.Table || [], ['CODE', 'DEFINITION_', 'RISKLIMIT', 'TLBAKIYE', 'DOVBAKIYE'], {
            edit: [],
            buttons: function (r, td) {
                V.button(td, 'Talep oluştur', function () {
                    V.call('carisecim', V.tags({
                        CARIREF: r.LOGICALREF, CODE: r.CODE, DEFINITION_: r.DEFINITION_,
                        RISKLIMIT: V.text(r.RISKLIMIT), TLBAKIYE: V.text(r.TLBAKIYE), KULLANICI: V.val('KULLANICI')
                    }), function (d) { if (V.ok(d)) yukle(); });
                });
            }
        });
    });
}
yukle();
</script>
</body>
</html>
