<%@ WebService Language="vb" CodeBehind="Logo_mukellefkontrol.asmx.vb" Class="VelreRio.Logo_mukellefkontrol" %>
