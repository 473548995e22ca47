<%@ WebService Language="VB" Class="WebService.WebService, WebService" %>
