<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="dirPickerWin.aspx.vb" Inherits="iFileManager.dirPickerWin" %>
<!DOCTYPE html>
<html>
<head>
  <title>Choose a folder</title>
  <style type="text/css">.selectedItem { background-color: #cde; font-weight: bold; } #FolderTree ul { list-style: none; padding-left: 1.2em; }</style>
  <script type="text/javascript">
    function closewindow() { window.close(); }
    // The tree calls this when a node is clicked; the node's Value is "RootID|\path".
    function NodeClick(node) {
      document.getElementById('hPath').value = node.Value.substring(node.Value.indexOf('|') + 1);
      document.getElementById('hLastSelID').value = node.ClientID;
    }
    // Hands "RootName:\path" to the opener's destination box (txtNewParent) and closes.
    function choose() {
      var o = window.opener;
      if (o && !o.closed && o.document.getElementById('txtNewParent')) {
        o.document.getElementById('txtNewParent').value = document.getElementById('hRootName').value + ':' + document.getElementById('hPath').value;
      }
      closewindow();
    }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <div id="dvRootSelector" runat="server">
      Root: <asp:DropDownList id="listRoots" runat="server" AutoPostBack="true" />
    </div>
    <radT:RadTreeView id="FolderTree" runat="server" />
    <ic:ScrollMem id="ScrollMem1" runat="server" />
    <input type="hidden" id="hRoot" runat="server" />
    <input type="hidden" id="hRootName" runat="server" />
    <input type="hidden" id="hPath" runat="server" />
    <input type="hidden" id="hLastSelID" runat="server" />
    <p>
      <input type="button" id="btnChoose" value="Choose" onclick="choose();" />
      <input type="button" value="Cancel" onclick="closewindow();" />
    </p>
  </form>
</body>
</html>
