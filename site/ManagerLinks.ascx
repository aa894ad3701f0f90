<%@ Control Language="C#" Inherits="BaseClasses.Web.UI.BaseUserControl, BaseClasses" %>
<a href="Managers.aspx">Managers</a>
