<%@ WebService Language="C#" Class="EsfaServicio.WebServices.Esfa3.WsEsfa3Auto" %>
