<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Sys_Poskasatanimlari.aspx.vb" Inherits="VelreRio.sys_poskasatanimlari" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>POS Kasa Tanımları</title></head>
<body>
<h3>POS Kasa Tanımları</h3>
<div id="mesaj"></div>
<div id="poslar"></div>
<p>
<button type="button" onclick="posEkle()">Kasa ekle</button>
<button type="button" onclick="listeKaydet()">Kasa listesini kaydet</button>
</p>
<fieldset><legend>Kopyala / temizle</legend>
Kaynak kasa: <input id="CopyPOSREF" size="4" />
Hedef kasa: <input id="PastePOSREF" size="4" />
<button type="button" onclick="kopyala('CopyPaste')">Kopyala</button>
<button type="button" onclick="kopyala('CLear')">Hedefi temizle</button>
</fieldset>
<h4>Kasa ayarları: <span id="secili"></span></h4>
<div id="ayarlar"></div>
<p>
<button type="button" onclick="ayarlar.push({ TIP: '', VALUE: '' }); cizAyar()">Ayar ekle</button>
<button type="button" onclick="ayarKaydet()">Ayarları kaydet</button>
</p>
<fieldset><legend>Perakende cari (vcariref)</legend>
Cari ara: <input id="cariaramatex" size="20" />
<button type="button" onclick="cariAra()">Ara</button>
<div id="cariler"></div>
</fieldset>
<h4>Kasa kullanıcıları</h4>
<div id="kullanicilar"></div>
<p><button type="button" onclick="kullaniciKaydet()">Kullanıcıları kaydet</button></p>
<script src="velrerio.js"></script>
<script>
var poslar = [], ayarlar = [], kullanicilar = [], posref = '';
var listeler = [['İşyeri', 'l_div'], ['Bölüm', 'l_dept'], ['Fabrika', 'l_fac'], ['Ambar', 'l_wh'], ['Özel kod', 'l_spe'],
    ['Banka hesabı', 'l_bacc'], ['Banka', 'l_bank'], ['Ödeme planı', 'l_pay'], ['Satış elemanı', 'l_slsm'], ['Kasa kartı', 'l_ks'], ['Döviz', 'l_cur']];
var cizAyar = V.kv('ayarlar', ayarlar, listeler);
function yukle() {
    V.call('PosListLoad', undefined, function (d) {
        var o = V.json(d); if (!o) return;
        poslar = o.POSACK || [];
        V.grid('poslar', poslar, ['POSREF', 'ACK', 'ACTIVE'], {
            edit: ['ACK', 'ACTIVE'], check: ['ACTIVE'], size: 20, del: true,
            buttons: function (r, td) { V.button(td, 'Seç', function () { posYukle(r.POSREF); }); }
        });
    });
}
function posEkle() {
    var m = 0;
    poslar.forEach(function (p) { m = Math.max(m, parseInt(p.POSREF, 10) || 0); });
    poslar.push({ POSREF: m + 1, ACK: '', ACTIVE: 1 });
    V.grid('poslar', poslar, ['POSREF', 'ACK', 'ACTIVE'], {
        edit: ['ACK', 'ACTIVE'], check: ['ACTIVE'], size: 20, del: true,
        buttons: function (r, td) { V.button(td, 'Seç', function () { posYukle(r.POSREF); }); }
    });
}
function listeKaydet() {
    V.call('KaydetPoslist', JSON.stringify({ data: poslar.map(function (p) { return { POSREF: V.text(p.POSREF), ACK: V.text(p.ACK), ACTIVE: String(p.ACTIVE) === '1' ? '1' : '0' }; }) }), function (d) {
        if (V.ok(d)) yukle();
    });
}
function posYukle(ref) {
    V.call('Posyukle', String(ref), function (d) {
        var o = V.json(d); if (!o) return;
        posref = String(ref);
        V.$('secili').textContent = posref + (o.POSACK && o.POSACK.length ? ' ' + V.text(o.POSACK[0].ACK) : '');
        var nrad = function (r) { return r.NR + ' ' + r.NAME; }, nr = function (r) { return r.NR; };
        V.datalist('l_div', o.L_CAPIDIV, nr, nrad);
        V.datalist('l_dept', o.L_CAPIDEPT, nr, nrad);
        V.datalist('l_fac', o.L_CAPIFACTORY, nr, nrad);
        V.datalist('l_wh', o.L_CAPIWHOUSE, nr, nrad);
        V.datalist('l_spe', o._SPECODES, function (r) { return r.SPECODE; });
        V.datalist('l_bacc', o._BANKACC, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.DEFINITION_); });
        V.datalist('l_bank', o._BNCARD, function (r) { return r.LOGICALREF; }, function (r) { return V.text(r.DEFINITION_); });
        V.datalist('l_pay', o._PAYPLANS, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE; });
        V.datalist('l_slsm', o.L_SHPAGENT, function (r) { return r.CODE; }, function (r) { return V.text(r.TITLE); });
        V.datalist('l_ks', o._KSCARD, function (r) { return r.LOGICALREF; }, function (r) { return r.CODE + ' ' + V.text(r.NAME); });
        V.datalist('l_cur', o.L_CURRENCYLIST, function (r) { return r.CURTYPE; }, function (r) { return r.CURCODE; });
        ayarlar.length = 0;
        (o.POSAYAR || []).forEach(function (r) { ayarlar.push({ TIP: r.TIP, VALUE: r.VALUE }); });
        cizAyar();
        var izinli = (o.POSUSER || []).map(function (u) { return String(u.USERREF); });
        kullanicilar = (o.KULLANICI || []).map(function (k) { return { ID: k.ID, ADI: k.ADI, CHECKED: izinli.indexOf(String(k.ID)) >= 0 ? '1' : '0' }; });
        V.grid('kullanicilar', kullanicilar, ['ID', 'ADI', 'CHECKED'], { edit: ['CHECKED'], check: ['CHECKED'] });
    });
}
function ayarKaydet() {
    if (!posref) { V.msg('Önce kasa seçin'); return; }
    V.call('Kaydet', JSON.stringify({ data: V.kvData(ayarlar, { POSREF: posref }) }), function (d) { V.ok(d); });
}
function kullaniciKaydet() {
    if (!posref) { V.msg('Önce kasa seçin'); return; }
    V.call('Kaydetuserlist', JSON.stringify({ data: kullanicilar.map(function (k) { return { POSREF: posref, USERREF: String(k.ID), CHECKED: k.CHECKED }; }) }), function (d) { V.ok(d); });
}
function cariAra() {
    V.call('carikartlar', V.tags({ cariaramatex: V.val('cariaramatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.grid('cariler', o.Table || [], ['LOGICALREF', 'CODE', 'DEFINITION_', 'RISKLIMIT', 'TLBAKIYE'], {
            edit: [],
            buttons: function (r, td) {
                V.button(td, 'Perakende cari yap', function () {
                    var a = ayarlar.filter(function (x) { return x.TIP === 'vcariref'; })[0];
                    if (!a) { a = { TIP: 'vcariref' }; ayarlar.push(a); }
                    a.VALUE = String(r.LOGICALREF);
                    cizAyar();
                    V.msg(r.CODE + ' ' + r.DEFINITION_ + ': kaydetmek için "Ayarları kaydet"');
                });
            }
        });
    });
}
function kopyala(tip) {
    var o = { TYPE: tip, CopyPOSREF: V.val('CopyPOSREF'), PastePOSREF: V.val('PastePOSREF') };
    if (tip === 'CLear') { delete o.CopyPOSREF; if (!confirm('Kasa ' + o.PastePOSREF + ' temizlensin mi?')) return; }
    V.call('CopyPastePosdata', JSON.stringify({ data: [o] }), function (d) { if (V.ok(d)) yukle(); });
}
yukle();
</script>
</body>
</html>
