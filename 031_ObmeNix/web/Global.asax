<%@ Application Codebehind="Global.asax.cs" Inherits="ObmeNix.MvcApplication" Language="C#" %>
