<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Fisdokumu.aspx.vb" Inherits="VelreRio.Fisdokumu" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Fiş Dökümü</title></head>
<body>
<h3>Fiş Dökümü</h3>
<p>
Tür: <select id="tur_select"><option value="">Tümü</option><option value="cari">Cari</option><option value="perakende">Perakende</option><option value="islenmeyen">İşlenmeyen</option><option value="perakendebekleme">Perakende bekleyen</option></select>
Belge türü: <select id="belgetur_select"><option value="">Tümü</option><option value="kagit">Kağıt</option><option value="fatura">Fatura</option><option value="arsiv">Arşiv</option></select>
İşyeri: <select id="isyeri_select" multiple size="3"></select>
</p>
<p>
Tarih: <input id="satistop_tarih1" size="10" /> <input id="satistop_time1" size="5" value="00:00" />
- <input id="satistop_tarih2" size="10" /> <input id="satistop_time2" size="5" value="23:59" />
Fiş no: <input id="fisnotex" size="10" />
Cari kodu: <input id="carikodtext" size="10" />
Cari ünvanı: <input id="cariacktex" size="15" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="fisler"></div>
<h4>Satırlar</h4><div id="satirlar"></div>
<script src="velrerio.js"></script>
<script>
V.$('satistop_tarih1').value = V.today();
V.$('satistop_tarih2').value = V.today();
var faturano = new URLSearchParams(location.search).get('faturano');
V.call('FirstLoad', '', function (d) {
    var o = V.json(d); if (!o) return;
    V.fill('isyeri_select', o.Table, function (r) { return "'" + r.ISYR.substring(0, 3) + "'"; }, function (r) { return r.ISYR; });
});
function getir() {
    V.call('GetAllData', V.tags({
        tur_select_val: V.val('tur_select'),
        belgetur_select_val: V.val('belgetur_select'),
        isyeri_select_val: V.selected('isyeri_select').join(','),
        satistop_tarih1_val: V.val('satistop_tarih1'),
        satistop_time1_val: V.val('satistop_time1'),
        satistop_tarih2_val: V.val('satistop_tarih2'),
        satistop_time2_val: V.val('satistop_time2'),
        fisnotex_val: V.val('fisnotex'),
        carikodtext_val: V.val('carikodtext'),
        cariacktex_val: V.val('cariacktex')
    }), function (d) {
        var o = V.json(d); if (!o) return;
        var satir = o.Table3 || [];
        V.$('satirlar').innerHTML = '';
        V.table('fisler', o.Table2, {
            cols: ['ID', 'DRM', 'POS', 'FISNO', 'TARIH', 'BELNO', 'ISYR', 'CKOD', 'UNVAN', 'PROFILID', 'NETTOT', 'THS_NAKIT', 'THS_KREDIKART', 'THS_VERESIYE', 'THS_HAVALE', 'THSLFISNO', 'ZNO'],
            click: function (r) { V.table('satirlar', satir.filter(function (s) { return s.FATFISREF === r.ID; })); }
        });
    });
}
if (faturano) { V.$('fisnotex').value = faturano; getir(); }
</script>
</body>
</html>
