<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FM_deleteFolder.aspx.vb" Inherits="iFileManager.FM_deleteFolder" %>
<!DOCTYPE html>
<html>
<head>
  <title>Delete Folder</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <asp:Label id="lblPageTitle" runat="server" Visible="false" />
    <asp:Label id="lblChangeLog" runat="server" Visible="false" />
    <div id="dvDelete" runat="server">
      <p><asp:Label id="lblMsg" runat="server" /></p>
      <p>Delete the folder <b><asp:Label id="lblFolder" runat="server" /></b>?</p>
      <p>
        <asp:Button id="btnDelete" runat="server" Text="Delete" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
      <p><input type="button" value="Close" onclick="closewindow();" /></p>
    </div>
    <div id="dvError" runat="server">
      <p><asp:Label id="lblErrMsg" runat="server" /></p>
      <p><input type="button" value="Close" onclick="closewindow();" /></p>
    </div>
    <div id="dvError2" runat="server">
      <p>The folder <b><asp:Label id="lblErrMsg2" runat="server" /></b> no longer exists on disk. Do you want to delete its record?</p>
      <p>
        <asp:Button id="btnDelFromDB" runat="server" Text="Delete the record" Visible="false" />
        <input type="button" value="Close" onclick="closewindow();" />
      </p>
    </div>
  </form>
</body>
</html>
