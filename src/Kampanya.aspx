<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Kampanya.aspx.vb" Inherits="VelreRio.Kampanya" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Kampanya</title></head>
<body>
<h3>Kampanyalar</h3>
<div id="mesaj"></div>
<div id="kampanyalar"></div>
<h4>Kampanya</h4>
<p>
Kod: <input id="KKOD" size="12" maxlength="20" />
Açıklama: <input id="KACK" size="25" />
Türü: <input id="KTURU" size="3" value="1" />
Başlangıç: <input id="BASTAR" type="date" />
Bitiş: <input id="BITTAR" type="date" />
Günler: <input id="GUN" size="14" value="1,2,3,4,5,6,7" />
</p>
<p>
Alt tutar: <input id="ALTUTAR" size="7" value="0" />
İndirim tutarı: <input id="INDTUTAR" size="7" value="0" />
İndirim oranı: <input id="INDORN" size="5" value="0" />
İndirim türü: <input id="INDTURU" size="3" value="1" />
Cari tipi: <input id="CARITIP" size="3" value="0" />
Aktif: <input id="AKTIF" type="checkbox" checked />
<button type="button" onclick="yeni()">Yeni</button>
<button type="button" onclick="kaydet()">Kaydet</button>
</p>
<fieldset><legend>Malzeme ara</legend>
Barkod: <input id="barkodamatex" size="13" />
Malzeme: <input id="Malzemearamatex" size="15" />
<button type="button" onclick="malzemeAra()">Ara</button>
Hediye ürünü satırı: <input id="psatir" size="3" />
<div id="malzemeler"></div>
</fieldset>
<h4>Satırlar</h4>
<div id="satirlar"></div>
<script src="velrerio.js"></script>
<script>
var alanlar = ['STREF', 'STKOD', 'STACK', 'BSETREF', 'BREF', 'BIRIM', 'MIKTAR', 'KDV', 'SATFIYAT', 'FIYAT', 'IND',
    'PSTREF', 'PSTKOD', 'PSTACK', 'PBSETREF', 'PBREF', 'PBIRIM', 'PMIKTAR', 'PKDV', 'PSATFIYAT', 'PFIYAT', 'PIND',
    'PUAN', 'PTUTAR', 'MAXMIKTAR', 'SATEKLE', 'FIYATTIP', 'PFIYATTIP', 'PMAXMIKTAR'];
var satirlar = [], kayitli = [], kayitliKod = '';
var ciz = V.grid('satirlar', satirlar,
    ['STKOD', 'STACK', 'BIRIM', 'MIKTAR', 'SATFIYAT', 'FIYAT', 'IND', 'MAXMIKTAR', 'PSTKOD', 'PSTACK', 'PMIKTAR', 'PFIYAT', 'PIND', 'PUAN', 'PTUTAR', 'PMAXMIKTAR', 'SATEKLE', 'FIYATTIP', 'PFIYATTIP'],
    {
        edit: ['MIKTAR', 'SATFIYAT', 'FIYAT', 'IND', 'MAXMIKTAR', 'PMIKTAR', 'PFIYAT', 'PIND', 'PUAN', 'PTUTAR', 'PMAXMIKTAR', 'SATEKLE', 'FIYATTIP', 'PFIYATTIP'],
        check: ['SATEKLE', 'FIYATTIP', 'PFIYATTIP'], del: true, size: 5,
        ondel: function (r) {
            if (kayitli.indexOf(r) < 0) return true;
            V.call('Satirsil', V.tags({ KKOD: kayitliKod, STREF: r.STREF }), function (d) {
                if (V.ok(d)) { kayitli.splice(kayitli.indexOf(r), 1); satirlar.splice(satirlar.indexOf(r), 1); ciz(); }
            });
            return false;
        }
    });
function bosSatir() {
    var s = {};
    alanlar.forEach(function (a) { s[a] = /KOD|ACK|BIRIM/.test(a) ? '' : '0'; });
    return s;
}
function liste() {
    V.call('GetAllData', '', function (d) {
        var o = V.json(d); if (!o) return;
        V.table('kampanyalar', o.Table, {
            cols: ['KKOD', 'KACK', 'KTURU', 'BASTAR', 'BITTAR', 'GUN', 'ALTUTAR', 'INDTUTAR', 'INDORN', 'INDTURU', 'MAXMIKTAR', 'AKTIF', ''],
            cell: function (r, c, td) {
                if (c !== '') return false;
                var b1 = document.createElement('button'); b1.type = 'button'; b1.textContent = 'Düzenle';
                b1.onclick = function () { duzenle(r.KKOD); };
                var b2 = document.createElement('button'); b2.type = 'button'; b2.textContent = 'Sil';
                b2.onclick = function () {
                    if (!confirm(r.KKOD + ' silinsin mi?')) return;
                    V.call('Kayit_sil', V.tags({ KKOD: r.KKOD }), function (d) { if (V.ok(d)) liste(); });
                };
                td.appendChild(b1); td.appendChild(b2);
                return true;
            }
        });
    });
}
function yeni() {
    ['KKOD', 'KACK', 'BASTAR', 'BITTAR'].forEach(function (k) { V.$(k).value = ''; });
    satirlar.length = 0; kayitli.length = 0; kayitliKod = '';
    ciz();
}
function duzenle(kkod) {
    V.call('GetEditData', V.tags({ KKOD: kkod }), function (d) {
        var o = V.json(d); if (!o || !o.Table.length) return;
        var h = o.Table[0];
        ['KKOD', 'KACK', 'KTURU', 'BASTAR', 'BITTAR', 'GUN', 'ALTUTAR', 'INDTUTAR', 'INDORN', 'INDTURU', 'CARITIP'].forEach(function (k) { V.$(k).value = V.text(h[k]); });
        V.$('AKTIF').checked = String(h.AKTIF) === '1';
        satirlar.length = 0; kayitli.length = 0; kayitliKod = h.KKOD;
        (o.Table1 || []).forEach(function (r) {
            var s = {};
            alanlar.forEach(function (a) { s[a] = r[a] === null || r[a] === undefined ? '' : r[a]; });
            satirlar.push(s); kayitli.push(s);
        });
        ciz();
    });
}
function malzemeAra() {
    V.call('GetMalzeme', V.tags({ barkodamatex_val: V.val('barkodamatex'), Malzemearamatex_val: V.val('Malzemearamatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('malzemeler', o.Table, {
            cols: ['MKOD', 'MACK', 'BARKOD', 'BIRIM', 'KDV', 'FSTOK', 'FIYAT', ''],
            cell: function (r, c, td) {
                if (c !== '') return false;
                var b1 = document.createElement('button'); b1.type = 'button'; b1.textContent = 'Satır ekle';
                b1.onclick = function () {
                    var s = bosSatir();
                    s.STREF = r.REF; s.STKOD = r.MKOD; s.STACK = r.MACK; s.BSETREF = r.BSETREF; s.BREF = r.BREF;
                    s.BIRIM = r.BIRIM; s.KDV = r.KDV; s.SATFIYAT = r.FIYAT; s.FIYAT = r.FIYAT; s.MIKTAR = '1';
                    satirlar.push(s); ciz();
                };
                var b2 = document.createElement('button'); b2.type = 'button'; b2.textContent = 'Hediye ürünü';
                b2.onclick = function () {
                    var s = satirlar[(parseInt(V.val('psatir'), 10) || satirlar.length) - 1];
                    if (!s) { V.msg('Önce satır ekleyin'); return; }
                    s.PSTREF = r.REF; s.PSTKOD = r.MKOD; s.PSTACK = r.MACK; s.PBSETREF = r.BSETREF; s.PBREF = r.BREF;
                    s.PBIRIM = r.BIRIM; s.PKDV = r.KDV; s.PSATFIYAT = r.FIYAT; s.PFIYAT = r.FIYAT; s.PMIKTAR = '1';
                    ciz();
                };
                td.appendChild(b1); td.appendChild(b2);
                return true;
            }
        });
    });
}
function sayi(id) { var v = V.val(id); if (v.indexOf(',') >= 0) v = v.replace(/\./g, '').replace(',', '.'); return v || '0'; }
function kaydet() {
    if (!V.val('KKOD') || !V.val('BASTAR') || !V.val('BITTAR')) { V.msg('Kod, başlangıç ve bitiş tarihi gerekli'); return; }
    var baslik = {
        KKOD: V.val('KKOD'), KACK: V.val('KACK'), KTURU: V.val('KTURU'), BASTAR: V.val('BASTAR'), BITTAR: V.val('BITTAR'),
        GUN: V.val('GUN'), ALTUTAR: sayi('ALTUTAR'), INDTUTAR: sayi('INDTUTAR'), INDORN: sayi('INDORN'),
        INDTURU: V.val('INDTURU'), CARITIP: V.val('CARITIP'), AKTIF: V.$('AKTIF').checked ? '1' : '0'
    };
    V.call('KampanyaKaydet', JSON.stringify({ data: [{ FisBaslik_Data: [baslik], FisDetay_Data: satirlar }] }), function (d) {
        if (V.ok(d)) { liste(); duzenle(baslik.KKOD); }
    });
}
liste();
</script>
</body>
</html>
