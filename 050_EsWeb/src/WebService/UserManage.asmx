<%@ WebService Language="C#" Class="EsWeb.WebService.UserManage26" %>
