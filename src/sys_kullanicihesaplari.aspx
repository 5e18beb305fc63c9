<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_kullanicihesaplari.aspx.vb" Inherits="VelreRio.sys_kullanicihesaplari" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Kullanıcı Hesapları</title></head>
<body>
<h3>Kullanıcı Hesapları</h3>
<p>Yetkiler -1-,-2-,... biçiminde yazılır.</p>
<div id="mesaj"></div>
<div id="liste"></div>
<p>
<button type="button" onclick="ekle()">Kullanıcı ekle</button>
<button type="button" onclick="kaydet()">Kaydet</button>
</p>
<script src="velrerio.js"></script>
<script>
var alan = ['ID', 'ADI', 'SIFRE', 'YETKI', 'IYETKI', 'ISYERI', 'SATEL'];
var kullanicilar = [];
var ciz = V.grid('liste', kullanicilar, alan, { edit: ['ADI', 'SIFRE', 'YETKI', 'IYETKI', 'ISYERI', 'SATEL'], del: true, list: { ISYERI: 'l_isyeri', SATEL: 'l_satel' } });
V.call('kullaniciyukle', undefined, function (d) {
    var o = V.json(d); if (!o) return;
    V.datalist('l_isyeri', o.isyeri, function (r) { return r.NR; }, function (r) { return r.NAME; });
    V.datalist('l_satel', o.satel, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.DEFINITION_); });
    (o.Table || []).forEach(function (r) { kullanicilar.push(r); });
    ciz();
});
function ekle() {
    var m = 0;
    kullanicilar.forEach(function (k) { m = Math.max(m, parseInt(k.ID, 10) || 0); });
    kullanicilar.push({ ID: String(m + 1), ADI: '', SIFRE: '', YETKI: '', IYETKI: '0', ISYERI: '', SATEL: '' });
    ciz();
}
function kaydet() {
    V.call('kullaniciKaydet', JSON.stringify({
        data: kullanicilar.map(function (r) { var o = {}; alan.forEach(function (a) { o[a] = V.text(r[a]); }); return o; })
    }), function (d) { V.ok(d); });
}
</script>
</body>
</html>
