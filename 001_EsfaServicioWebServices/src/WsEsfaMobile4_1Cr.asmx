<%@ WebService Language="C#" Class="EsfaServicio.WebServices.WsEsfaMobile4_1Cr" %>
