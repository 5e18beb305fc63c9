<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="sys_yonetimbaglanti.aspx.vb" Inherits="VelreRio.sys_yonetimbaglanti" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Yönetim - Bağlantı</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3>SQL Server Bağlantısı</h3>
        <p>Sunucu <asp:TextBox ID="servertex" runat="server" /></p>
        <p>Kullanıcı <asp:TextBox ID="usertex" runat="server" /></p>
        <p>Şifre <asp:TextBox ID="paswordtex" runat="server" /></p>
        <p>
            <asp:Button ID="baglanbutton" runat="server" Text="Bağlan" />
            <asp:Image ID="baglantiok" runat="server" AlternateText="Bağlantı Başarılı" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==" />
            <asp:Image ID="baglantierr" runat="server" AlternateText="Bağlantı Hatası" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==" />
        </p>
        <h3>Logo</h3>
        <p>Logo Database <asp:DropDownList ID="logodatatex" runat="server" AutoPostBack="true" /></p>
        <p>Firma <asp:DropDownList ID="logofirmatex" runat="server" AutoPostBack="true" /></p>
        <p>Dönem <asp:DropDownList ID="logodonemtex" runat="server" AutoPostBack="true" /></p>
        <h3>Velmerix</h3>
        <p>Velmerix Database <asp:DropDownList ID="rposdatatex" runat="server" AutoPostBack="true" /></p>
        <p>Servis Port <asp:TextBox ID="servisport" runat="server" AutoPostBack="true" /></p>
        <p>Firma Ünvanı <asp:TextBox ID="unvantex" runat="server" AutoPostBack="true" /></p>
        <p>Yeni Database <asp:TextBox ID="dataadi" runat="server" /> <asp:Button ID="yenidatabutton" runat="server" Text="Oluştur" /></p>
        <p>Versiyon <%= versiyon %></p>
    </form>
</body>
</html>
