<%@ Application Codebehind="Global.asax.cs" Inherits="MiviBex.Web.MvcApplication" Language="C#" %>
