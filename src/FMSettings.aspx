<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FMSettings.aspx.vb" Inherits="iFileManager.FMSettings" %>
<!DOCTYPE html>
<html>
<head><title>Settings</title></head>
<body>
  <form id="Form1" runat="server">
    <h1>Settings</h1>
    <p><asp:Label id="lblMsg" runat="server" /></p>
    <table>
      <tr><td>Temporary folder</td><td><asp:TextBox id="txtTempDir" runat="server" Columns="60" /></td></tr>
      <tr><td>Panel label text</td><td><asp:TextBox id="txtPanelLabelText" runat="server" Columns="60" /></td></tr>
      <tr><td>Indexer ID (linked server)</td><td><asp:TextBox id="txtIndexerID" runat="server" Columns="60" /></td></tr>
    </table>
    <p>
      <asp:Button id="btnOk" runat="server" Text="Save" />
      <ig:RedirectButton id="btnRootPermissions" runat="server" Text="Roots and root permissions" URL="Settings_Roots.aspx" />
    </p>
    <p><a href="FMHome.aspx">Home</a></p>
  </form>
</body>
</html>
