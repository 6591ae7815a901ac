<%@ WebService Language="C#" Class="EsfaServicio.WebServices.WsEsfaMobile38" %>
