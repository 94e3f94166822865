<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FMHome.aspx.vb" Inherits="iFileManager.FMHome" %>
<!DOCTYPE html>
<html>
<head><title>File Manager</title></head>
<body>
  <form id="Form1" runat="server">
    <div id="divMain" runat="server">
      <h1>File Manager</h1>
      <ul>
        <li><a href="FM_viewFolder.aspx">Browse folders</a></li>
        <li><a href="FM_viewResult.aspx">Search files</a></li>
        <li><a href="FM_viewLog.aspx">Access log</a></li>
        <li><a href="Settings_Roots.aspx">Roots</a></li>
        <li><a href="FMSettings.aspx">Settings</a></li>
        <li><a href="FMSettings_icons.aspx">File types</a></li>
        <li><a href="FMAdmin.aspx">Admin role</a></li>
      </ul>
    </div>
  </form>
</body>
</html>
