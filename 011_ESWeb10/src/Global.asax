<%@ Application Language="C#" Inherits="ESWeb10.ESWeb10.Global" %>
