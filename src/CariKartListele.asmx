<%@ WebService Language="vb" CodeBehind="CariKartListele.asmx.vb" Class="VelreRio.CariKartListele" %>
