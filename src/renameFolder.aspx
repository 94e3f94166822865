<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="renameFolder.aspx.vb" Inherits="iFileManager.renameFolder" %>
<!DOCTYPE html>
<html>
<head>
  <title>Rename Folder</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
    // Refreshes the opener (the folder view); with pointToFolder it opens the given folder there.
    function refreshParent(pointToFolder, path, closeMe) {
      var o = window.opener;
      if (o && !o.closed) {
        var d = o.document;
        if (pointToFolder && d.getElementById('hDir')) { d.getElementById('hDir').value = path; }
        if (d.getElementById('hRefresh')) { d.getElementById('hRefresh').value = '1'; }
        if (d.forms[0]) { d.forms[0].submit(); } else { o.location.reload(); }
      }
      if (closeMe) { window.close(); }
    }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <asp:Label id="lblPageTitle" runat="server" Visible="false" />
    <asp:Label id="lblChangeLog" runat="server" Visible="false" />
    <div id="dvRename" runat="server">
      <p><asp:Label id="lblMsg" runat="server" /></p>
      <p>Folder: <asp:Label id="lblExistingFolder" runat="server" /></p>
      <p>New name: <asp:TextBox id="txtNewFolderName" runat="server" /></p>
      <p>
        <asp:Button id="btnRename" runat="server" Text="Rename" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
      <div id="dvRefreshParent" runat="server">
        <script type="text/javascript">refreshParent(false, '', false);</script>
        <p><input type="button" value="Close" onclick="closewindow();" /></p>
      </div>
      <div id="dvPointParentToNewFolder" runat="server">
        <asp:Literal id="litPointParentToNewFolder" runat="server" />
      </div>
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
