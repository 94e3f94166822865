<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FMAdmin.aspx.vb" Inherits="iFileManager.FMAdmin" %>
<!DOCTYPE html>
<html>
<head><title>Admin role</title></head>
<body>
  <form id="Form1" runat="server">
    <div id="divMain" runat="server">
      <h1>Admin role</h1>
      <p>Switches the file manager administrator role of this session: the first click makes the session an administrator, each further click turns the role off or on again.</p>
      <asp:Button id="btnChangeRole" runat="server" Text="Switch admin role" />
      <p><a href="FMHome.aspx">Home</a></p>
    </div>
  </form>
</body>
</html>
