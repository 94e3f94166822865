<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="renameFile.aspx.vb" Inherits="iFileManager.renameFile" %>
<!DOCTYPE html>
<html>
<head>
  <title>Rename File</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
    // Reloads the opener (the folder view) after a change.
    function refreshParent() {
      var o = window.opener;
      if (o && !o.closed) {
        var d = o.document;
        if (d.getElementById('hRefresh')) { d.getElementById('hRefresh').value = '1'; }
        if (d.forms[0]) { d.forms[0].submit(); } else { o.location.reload(); }
      }
    }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <asp:Label id="lblPageTitle" runat="server" Visible="false" />
    <asp:Label id="lblChangeLog" runat="server" Visible="false" />
    <div id="dvRename" runat="server">
      <p><asp:Label id="lblMsg" runat="server" /></p>
      <p>File: <asp:Label id="lblExistingFile" runat="server" /></p>
      <p>New name: <asp:TextBox id="txtNewFileName" runat="server" /></p>
      <p>
        <asp:Button id="btnRename" runat="server" Text="Rename" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
      <script type="text/javascript">refreshParent();</script>
      <p><input type="button" value="Close" onclick="closewindow();" /></p>
    </div>
    <div id="dvError" runat="server">
      <p><asp:Label id="lblErrMsg" runat="server" /></p>
      <p>
        <asp:Button id="btnTryAgain" runat="server" Text="Try again" />
        <input type="button" value="Close" onclick="closewindow();" />
      </p>
    </div>
  </form>
</body>
</html>
