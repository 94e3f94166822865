<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="moveFolder.aspx.vb" Inherits="iFileManager.moveFolder" %>
<!DOCTYPE html>
<html>
<head>
  <title>Move Folder</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
    function refreshParent() {
      var o = window.opener;
      if (o && !o.closed) {
        var d = o.document;
        if (d.getElementById('hRefresh')) { d.getElementById('hRefresh').value = '1'; }
        if (d.forms[0]) { d.forms[0].submit(); } else { o.location.reload(); }
      }
    }
    // Opens the directory picker; it writes the chosen "RootName:\path" into txtNewParent.
    function pickDir() {
      window.open('dirPickerWin.aspx?fullpath=' + encodeURIComponent(document.getElementById('txtNewParent').value || document.getElementById('lblCurrParent').innerText),
        'dirPicker', 'width=400,height=500,resizable=yes,scrollbars=yes');
    }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <asp:Label id="lblPageTitle" runat="server" Visible="false" />
    <asp:Label id="lblChangeLog" runat="server" Visible="false" />
    <div id="dvMove" runat="server">
      <p><asp:Label id="lblMsg" runat="server" /></p>
      <p>Folder: <asp:Label id="lblFolder" runat="server" /></p>
      <p>Current location: <asp:Label id="lblCurrParent" runat="server" /></p>
      <p>Move to (RootName:\path): <asp:TextBox id="txtNewParent" runat="server" />
        <input type="button" value="Browse..." onclick="pickDir();" /></p>
      <p>
        <asp:Button id="btnMove" runat="server" Text="Move" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
      <div id="dvRefreshParent" runat="server" visible="false">
        <script type="text/javascript">refreshParent();</script>
      </div>
      <p><input type="button" value="Close" onclick="closewindow();" /></p>
    </div>
    <div id="dvPointParentToNewFolder" runat="server" visible="false">
      <asp:Literal id="litPointParentToNewFolder" runat="server" />
    </div>
    <div id="dvError" runat="server">
      <p><asp:Label id="lblErrMsg" runat="server" /></p>
      <p><input type="button" value="Close" onclick="closewindow();" /></p>
    </div>
  </form>
</body>
</html>
