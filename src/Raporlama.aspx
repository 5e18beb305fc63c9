<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Raporlama.aspx.vb" Inherits="VelreRio.Raporlama" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Raporlama</title></head>
<body>
<h3>Raporlama</h3>
<div id="bugun"></div>
<p>
İşyeri: <select id="isyeri" multiple size="3"></select>
Kasa: <select id="pos"><option value="">Tümü</option></select>
Tarih: <input id="tarih1" size="10" /> <input id="time1" size="5" value="00:00" />
- <input id="tarih2" size="10" /> <input id="time2" size="5" value="23:59" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="toplam"></div>
<h4>Tahsilat satırları</h4><div id="detay"></div>
<script src="velrerio.js"></script>
<script>
V.$('tarih1').value = V.today();
V.$('tarih2').value = V.today();
// Total columns and the column index CellClickData takes for each.
var kolon = [
    [5, 'Satış (nakit+kart+veresiye)', function (t) { return t['1-3'] + t['1-2'] + t['1-4']; }],
    [6, 'İade (nakit+kart)', function (t) { return t['2-3'] + t['2-2']; }],
    [7, 'Tüm tahsilatlar', null],
    [8, 'Nakit', function (t) { return t['1-3']; }],
    [9, 'Kredi kartı', function (t) { return t['1-2']; }],
    [10, 'Havale', function (t) { return t['1-8']; }],
    [11, 'İade nakit', function (t) { return t['2-3']; }],
    [12, 'İade kredi kartı', function (t) { return t['2-2']; }],
    [13, 'Veresiye', function (t) { return t['1-4']; }],
    [14, 'Diğer', null]
];
function filtre(pos) {
    return {
        satistop_isyeri_val: V.selected('isyeri').join(','),
        satistop_pos_val: pos,
        satistop_tarih1_val: V.val('tarih1'), satistop_time1_val: V.val('time1'),
        satistop_tarih2_val: V.val('tarih2'), satistop_time2_val: V.val('time2')
    };
}
function getir() {
    V.call('GetAllData', V.tags(filtre(V.val('pos'))), function (d) {
        var o = V.json(d); if (!o) return;
        if (o.BUGUN && o.BUGUN.length) V.$('bugun').textContent = o.BUGUN[0].TARIH;
        if (!V.$('isyeri').options.length)
            V.fill('isyeri', o.Table, function (r) { return "'" + V.text(r.ISYR).substring(0, 3) + "'"; }, function (r) { return r.ISYR; });
        if (V.$('pos').options.length < 2)
            V.fill('pos', o.Table1, function (r) { return r.POSREF; }, function (r) { return r.ACK; }, 'Tümü');
        // One row per POS, with the totals of each FISTIP-TIP pair, and a total row.
        var satir = {}, liste = [], genel = { POSREF: '', POSACK: 'Toplam', ISYR: '', TARIH: '', t: {} };
        (o.Table2 || []).forEach(function (r) {
            var s = satir[r.POSREF];
            if (!s) { s = satir[r.POSREF] = { POSREF: r.POSREF, POSACK: r.POSACK, ISYR: r.ISYR, TARIH: r.TARIH, t: {} }; liste.push(s); }
            s.t[r.FISTIP + '-' + r.TIP] = r.TUTAR;
        });
        liste.push(genel);
        liste.forEach(function (s) {
            ['1-3', '1-2', '1-4', '1-8', '2-3', '2-2'].forEach(function (k) {
                s.t[k] = s.t[k] || 0;
                if (s !== genel) genel.t[k] = (genel.t[k] || 0) + s.t[k];
            });
            kolon.forEach(function (k) { s[k[1]] = k[2] ? Math.round(k[2](s.t) * 100) / 100 : 'Göster'; });
        });
        V.$('detay').innerHTML = '';
        V.table('toplam', liste, {
            cols: ['POSREF', 'POSACK', 'ISYR', 'TARIH'].concat(kolon.map(function (k) { return k[1]; })),
            click: function (r, tr, c) {
                kolon.forEach(function (k) { if (k[1] === c) detay(r.POSREF, k[0]); });
            }
        });
    });
}
function detay(pos, columnindex) {
    var f = filtre(pos === '' ? V.val('pos') : pos);
    f.columnindex = columnindex;
    // CellClickData matches the whole ISYR text, so it gets one chosen workplace's text or none.
    var s = V.$('isyeri').selectedOptions;
    f.satistop_isyeri_val = s.length === 1 ? s[0].textContent : '';
    V.call('CellClickData', V.tags(f), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('detay', o.Table || [], { cols: ['TARIH_', 'POSACK_', 'ISYR', 'FISTIP', 'TIP', 'LFISNO', 'CARIREF', 'UNVAN', 'KKHSP', 'BANKA', 'TUTAR'] });
    });
}
getir();
</script>
</body>
</html>
