<%@ WebService Language="vb" CodeBehind="CariKartKayit.vb" Class="VelreRio.CariKartKayit" %>
