<%@ WebService Language="C#" Class="WsCore" %>
