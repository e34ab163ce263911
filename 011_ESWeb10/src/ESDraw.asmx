<%@ WebService Language="C#" Class="ESWeb10.ESWeb10.EsWebPushResult" %>
