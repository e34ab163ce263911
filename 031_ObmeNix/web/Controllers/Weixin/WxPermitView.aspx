<%@ Page Language="C#" Inherits="System.Web.Mvc.ViewPage" %>
<%-- Importing the WeChat Work address book when the application already has WeChat Work apps (ImportUserController.Index):
     its two wizards, as on the page without apps. --%>
<html>
<body>
  <a href="<%: Url.Action("ImportUser", "ImportUser") %>">Import</a>
  <a href="<%: Url.Action("AssWxUsers", "ImportUser") %>">Associate</a>
</body>
</html>
