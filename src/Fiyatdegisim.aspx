<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Fiyatdegisim.aspx.vb" Inherits="VelreRio.Fiyatdegisim" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Fiyat Değişim</title></head>
<body>
<h3>Fiyat Değişim</h3>
<p>Kullanıcı: <input id="KULADI" size="10" value="ADMIN" /></p>
<fieldset><legend>Malzeme getir</legend>
Barkod: <input id="barkodtex" size="13" />
Stok kodu: <input id="stokkodtektext" size="10" />
Stok kodu listesi: <textarea id="stokkodtext" rows="2" cols="12"></textarea>
Barkod listesi: <textarea id="stokbarkodlisttext" rows="2" cols="14"></textarea>
<button type="button" onclick="getir()">Getir</button>
</fieldset>
<fieldset><legend>Malzeme ara</legend>
Barkod: <input id="barkodamatex" size="13" />
Malzeme: <input id="Malzemearamatex" size="15" />
<button type="button" onclick="malzemeAra()">Ara</button>
<div id="malzemeler"></div>
</fieldset>
<fieldset><legend>Alış faturası</legend>
Ara: <input id="faturaaramatex" size="12" />
Tarih: <input id="fattarih1" size="10" /> - <input id="fattarih2" size="10" />
<button type="button" onclick="faturaAra()">Faturaları listele</button>
<div id="faturalar"></div>
</fieldset>
<div id="mesaj"></div>
<p>
<button type="button" onclick="kaydet()">Kaydet</button>
<button type="button" onclick="satirlar.length = 0; ciz()">Temizle</button>
<button type="button" onclick="kayitlariAl()">Kayıtları al</button>
</p>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
var satirlar = [];
var ciz = V.grid('liste', satirlar,
    ['MKOD', 'MACK', 'BIRIM', 'FISNO', 'TARIH', 'ALFIYATESKI', 'ALFIYAT', 'KARORAN', 'SATFIYATESKI', 'SATFIYAT', 'TANIMFIYATPERAKENDE', 'TANIMFIYATTOPTAN'],
    { edit: ['ALFIYAT', 'KARORAN', 'SATFIYAT'], del: true, size: 7 });
var t = new Date(); t.setDate(t.getDate() - 30);
V.$('fattarih1').value = V.pad(t.getDate()) + '.' + V.pad(t.getMonth() + 1) + '.' + t.getFullYear();
V.$('fattarih2').value = V.today();
V.call('FirstLoad', '', function (d) { V.json(d); });
function ekle(d) {
    var o = V.json(d); if (!o) return;
    (o.Table || []).forEach(function (r) { satirlar.push(r); });
    ciz();
}
function liste(id, key) {
    return JSON.stringify(V.val(id).split(/[\r\n,;]+/).map(function (s) { return s.trim(); })
        .filter(function (s) { return s !== ''; }).map(function (s) { var o = {}; o[key] = s; return o; }));
}
function getir(kod) {
    V.call('GetAllData', V.tags({
        barkodtex_val: kod ? '' : V.val('barkodtex'),
        stokkodtext_val: kod ? '' : (V.val('stokkodtext').trim() ? liste('stokkodtext', 'MKOD') : ''),
        stokbarkodlisttext_val: kod ? '' : (V.val('stokbarkodlisttext').trim() ? liste('stokbarkodlisttext', 'BARKOD') : ''),
        stokkodtektext_val: kod || V.val('stokkodtektext')
    }), ekle);
}
function malzemeAra() {
    V.call('GetMalzeme', V.tags({ barkodamatex_val: V.val('barkodamatex'), Malzemearamatex_val: V.val('Malzemearamatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('malzemeler', o.Table, { cols: ['MKOD', 'MACK', 'MACK2', 'BIRIM', 'FSTOK', 'FIYAT'], click: function (r) { getir(r.MKOD); } });
    });
}
function faturaAra() {
    V.call('GetFatura', V.tags({ faturaaramatex_val: V.val('faturaaramatex'), satistop_tarih1_val: V.val('fattarih1'), satistop_tarih2_val: V.val('fattarih2') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('faturalar', o.Table, {
            cols: ['FISNO', 'TARIH', 'BNO', 'CKOD', 'UNVAN', 'TUTAR', 'LOGOUSER', 'DEGISIMID'],
            click: function (r) { V.call('GetFaturaDetay', V.tags({ FATREF: r.REF }), ekle); }
        });
    });
}
function kaydet() {
    var kuladi = V.val('KULADI');
    satirlar.forEach(function (r) { r.KULADI = kuladi; });
    V.call('FiyatKaydet', JSON.stringify({ data: satirlar }), function (d) { if (V.ok(d)) { satirlar.length = 0; ciz(); } });
}
function kayitlariAl() {
    if (!confirm('Fiyat değişim geçmişi silinip eski kayıtlardan yeniden alınacak. Devam edilsin mi?')) return;
    V.call('KayitlariAl', '', function (d) { V.ok(d); });
}
</script>
</body>
</html>
