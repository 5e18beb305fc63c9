<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_geneltanimlar.aspx.vb" Inherits="VelreRio.sys_geneltanimlar" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Genel Tanımlar</title></head>
<body>
<h3>Genel Tanımlar</h3>
<fieldset><legend>Logo Objects</legend>
Kullanıcı: <input id="objuser" size="12" />
Şifre: <input id="objpasword" type="password" size="12" />
<button type="button" onclick="test()">Test</button>
Objects ile aktar: <input id="objcek" type="checkbox" />
Fiş no şablonu: <input id="fisnosabloncek" type="checkbox" />
</fieldset>
<fieldset><legend>Fiyat ve fiş</legend>
Günlük fiş (perakende cari): <input id="gunlukfiscek" type="checkbox" />
Fiyat önceliği (oncelik): <input id="oncelik" size="3" />
Perakende sıralama (siralama): <input id="siralama" size="3" />
Toptan sıralama (tsiralama): <input id="tsiralama" size="3" />
</fieldset>
<fieldset><legend>Perakende cari (vcariref)</legend>
<input id="vcariref" size="8" /> <span id="cariadi"></span>
Cari ara: <input id="cariaramatex" size="20" />
<button type="button" onclick="cariAra()">Ara</button>
<div id="cariler"></div>
</fieldset>
<h4>Diğer ayarlar</h4>
<div id="ayarlar"></div>
<p>
<button type="button" onclick="ayarlar.push({ TIP: '', VALUE: '' }); cizAyar()">Ayar ekle</button>
<button type="button" onclick="kaydet()">Kaydet</button>
</p>
<div id="mesaj"></div>
<script src="velrerio.js"></script>
<script>
var metin = ['objuser', 'objpasword', 'oncelik', 'siralama', 'tsiralama', 'vcariref'];
var isaret = ['objcek', 'fisnosabloncek', 'gunlukfiscek'];
var ayarlar = [], vardi = {};
var cizAyar = V.kv('ayarlar', ayarlar, [['İşyeri', 'l_div'], ['Bölüm', 'l_dept'], ['Fabrika', 'l_fac'], ['Ambar', 'l_wh'], ['Özel kod', 'l_spe'],
    ['Cari', 'l_cari'], ['Banka hesabı', 'l_bacc'], ['Döviz', 'l_cur'], ['Banka', 'l_bank'], ['Sektör', 'l_sec']]);
V.call('yukledata', undefined, function (d) {
    var o = V.json(d); if (!o) return;
    var nr = function (r) { return r.NR; }, nrad = function (r) { return r.NR + ' ' + r.NAME; };
    V.datalist('l_div', o.Table1, nr, nrad);
    V.datalist('l_dept', o.Table2, nr, nrad);
    V.datalist('l_fac', o.Table3, nr, nrad);
    V.datalist('l_wh', o.Table4, nr, nrad);
    V.datalist('l_spe', o.Table5, function (r) { return r.SPECODE; });
    V.datalist('l_cari', o.Table6, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.DEFINITION_); });
    V.datalist('l_bacc', o.Table7, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE; });
    V.datalist('l_cur', o.Table8, function (r) { return r.CURTYPE; }, function (r) { return r.CURCODE; });
    V.datalist('l_bank', o.Table9, function (r) { return r.LOGICALREF; }, function (r) { return V.text(r.DEFINITION_); });
    V.datalist('l_sec', o.Table10, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.EXPLANATION); });
    (o.Table || []).forEach(function (r) {
        vardi[r.TIP] = true;
        if (metin.indexOf(r.TIP) >= 0) V.$(r.TIP).value = V.text(r.VALUE);
        else if (isaret.indexOf(r.TIP) >= 0) V.$(r.TIP).checked = V.text(r.VALUE) === '1';
        else if (!/^(IYETKI_|ISYERI_)/.test(r.TIP)) ayarlar.push({ TIP: r.TIP, VALUE: r.VALUE });
    });
    cizAyar();
});
function kaydet() {
    var veri = [];
    metin.forEach(function (k) { if (V.val(k) !== '' || vardi[k]) veri.push({ TIP: k, VALUE: V.val(k) }); });
    isaret.forEach(function (k) { veri.push({ TIP: k, VALUE: V.$(k).checked ? '1' : '0' }); });
    V.call('Kaydet', JSON.stringify({ data: veri.concat(V.kvData(ayarlar)) }), function (d) { V.ok(d); });
}
function test() {
    V.call('ObjectTest', JSON.stringify({ data: [{ objuser: V.val('objuser'), objpasword: V.val('objpasword') }] }), function (d) {
        V.msg(d === 'ok' ? 'Bağlantı sağlandı' : V.text(d));
    });
}
function cariAra() {
    V.call('carikartlar', V.tags({ cariaramatex: V.val('cariaramatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.grid('cariler', o.Table || [], ['LOGICALREF', 'CODE', 'DEFINITION_', 'RISKLIMIT', 'TLBAKIYE', 'DOVBAKIYE'], {
            edit: [],
            buttons: function (r, td) {
                V.button(td, 'Seç', function () { V.$('vcariref').value = r.LOGICALREF; V.$('cariadi').textContent = r.CODE + ' ' + V.text(r.DEFINITION_); });
            }
        });
    });
}
</script>
</body>
</html>
