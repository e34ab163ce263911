<%@ Application Codebehind="MvcApplication.cs" Inherits="EsWeb.MvcApplication" Language="C#" %>
