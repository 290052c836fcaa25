<%@ Page Language="C#" AutoEventWireup="true" Inherits="UserLanguageadd" %>
<%-- Markup only: every value comes from the page class in bin/App.dll --%>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8">
<title>Add UserLanguage</title>
</head>
<body>
<% UserLanguage_add.ShowPageHeader(); %>
<% UserLanguage_add.ShowMessage(); %>
<form name="fUserLanguageadd" method="post" action="<%= UserLanguage_add.PageUrl %>">
<input type="hidden" name="a_add" value="A">
<table>
<tr>
<td><%= UserLanguage_add.UserLanguage.CompanyID.FldCaption %></td>
<td><select id="x_CompanyID" name="x_CompanyID" <%= UserLanguage_add.UserLanguage.CompanyID.EditCustomAttributes %>><%= ewGlobal.ew_SelectOptions(UserLanguage_add.UserLanguage.CompanyID) %></select></td>
</tr>
<tr>
<td><%= UserLanguage_add.UserLanguage.LanguageCode.FldCaption %></td>
<td><input type="text" id="x_LanguageCode" name="x_LanguageCode" value="<%= UserLanguage_add.UserLanguage.LanguageCode.EditValue %>" <%= UserLanguage_add.UserLanguage.LanguageCode.EditCustomAttributes %>></td>
</tr>
<tr>
<td><%= UserLanguage_add.UserLanguage.UserID.FldCaption %></td>
<td><select id="x_UserID" name="x_UserID" <%= UserLanguage_add.UserLanguage.UserID.EditCustomAttributes %>><%= ewGlobal.ew_SelectOptions(UserLanguage_add.UserLanguage.UserID) %></select></td>
</tr>
</table>
<input type="submit" name="btnAction" value="Add">
</form>
<% UserLanguage_add.ShowPageFooter(); %>
</body>
</html>
