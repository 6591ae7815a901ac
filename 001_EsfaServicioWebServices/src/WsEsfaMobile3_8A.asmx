<%@ WebService Language="C#" Class="EsfaServicio.WebServices.WsEsfaMobile3_8A" %>
