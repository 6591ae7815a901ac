<%@ WebService Language="C#" Class="EsfaServicio.WsTest" %>
