<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="newFolder.aspx.vb" Inherits="iFileManager.FM_NewFolder" %>
<!DOCTYPE html>
<html>
<head>
  <title>New Folder</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <div id="dvCreate" runat="server">
      <p><asp:Label id="lblMsg" runat="server" /></p>
      <p>New folder name: <asp:TextBox id="txtNewFolderName" runat="server" /></p>
      <p>
        <asp:Button id="btnCreate" runat="server" Text="Create" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvInsertToDatabase" runat="server">
      <p>The folder already exists on disk but not in the file manager. Do you want to add it?</p>
      <p>
        <asp:Button id="btnInsert" runat="server" Text="Add the folder" />
        <input type="button" value="Cancel" onclick="closewindow();" />
      </p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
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
