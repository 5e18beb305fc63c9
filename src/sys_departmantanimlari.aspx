<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_departmantanimlari.aspx.vb" Inherits="VelreRio.sys_departmantanimlari" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Departman Tanımları</title></head>
<body>
<form id="form1" runat="server" onsubmit="return false">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<h3>Departman Tanımları</h3>
<div id="mesaj"></div>
<div id="departmanlar"></div>
<p>
<button type="button" onclick="ekle()">Departman ekle</button>
<button type="button" onclick="kaydet()">Departmanları kaydet</button>
</p>
<h4>Ayarlar</h4>
<div id="ayarlar"></div>
<p>
<button type="button" onclick="ayarlar.push({ TIP: '', VALUE: '' }); cizAyar()">Ayar ekle</button>
<button type="button" onclick="ayarKaydet()">Ayarları kaydet</button>
</p>
</form>
<script src="velrerio.js"></script>
<script>
var alan = ['TURU', 'GRUPKOD', 'OZELKOD', 'OZELKOD2', 'OZELKOD3', 'OZELKOD4', 'OZELKOD5', 'KDV', 'DEPNO'];
var departmanlar = [], ayarlar = [];
var ciz = V.grid('departmanlar', departmanlar, alan, {
    del: true, size: 8,
    list: { GRUPKOD: 'gruplist', OZELKOD: 'oz1', OZELKOD2: 'oz2', OZELKOD3: 'oz3', OZELKOD4: 'oz4', OZELKOD5: 'oz5' }
});
var cizAyar = V.kv('ayarlar', ayarlar, []);
V.call('yukledata', undefined, function (d) {
    var o = V.json(d); if (!o) return;
    var kod = o.Table1 || [];
    V.datalist('gruplist', kod.filter(function (r) { return r.CODETYPE == 4; }), function (r) { return r.SPECODE; });
    for (var n = 1; n <= 5; n++) V.datalist('oz' + n, V.specodes(kod, n), function (r) { return r.SPECODE; });
    (o.Table2 || []).forEach(function (r) { departmanlar.push(r); });
    ciz();
    (o.Table || []).forEach(function (r) { if (!/^(IYETKI_|ISYERI_)/.test(r.TIP)) ayarlar.push({ TIP: r.TIP, VALUE: r.VALUE }); });
    cizAyar();
});
function ekle() {
    var r = {};
    alan.forEach(function (a) { r[a] = ''; });
    departmanlar.push(r); ciz();
}
function kaydet() {
    V.call('Kaydet', JSON.stringify({
        data: departmanlar.map(function (r) { var o = {}; alan.forEach(function (a) { o[a] = V.text(r[a]); }); return o; })
    }), function (d) { V.ok(d); });
}
function ayarKaydet() {
    V.call('KaydetAyar', JSON.stringify({ data: V.kvData(ayarlar) }), function (d) { V.ok(d); });
}
</script>
</body>
</html>
