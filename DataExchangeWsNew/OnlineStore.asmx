<%@ WebService Language="C#" Class="OnlineStoreWS" %>
