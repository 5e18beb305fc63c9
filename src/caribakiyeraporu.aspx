<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="caribakiyeraporu.aspx.vb" Inherits="VelreRio.caribakiyeraporu" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Cari Bakiye Raporu</title></head>
<body>
<h3>Cari Bakiye Raporu</h3>
<p>
Cari ara: <input id="cariaramatex" size="20" />
<button type="button" onclick="getir()">Listele</button>
</p>
<div id="mesaj"></div>
<div id="liste"></div>
<script src="velrerio.js"></script>
<script>
function getir() {
    V.call('GetAllData', V.tags({ cariaramatex: V.val('cariaramatex') }), function (d) {
        var o = V.json(d); if (!o) return;
        V.table('liste', o.Table, { cols: ['LOGICALREF', 'CODE', 'DEFINITION_', 'RISKLIMIT', 'TLBAKIYE', 'DOVBAKIYE'] });
    });
}
</script>
</body>
</html>
