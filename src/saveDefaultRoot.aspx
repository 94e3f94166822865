<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="saveDefaultRoot.aspx.vb" Inherits="iFileManager.saveDefaultRoot" %>
<!DOCTYPE html>
<html>
<head><title>Default root</title></head>
<body>
  <form id="Form1" runat="server">
    <input type="hidden" id="hMsg" runat="server" />
    <p id="pMsg"></p>
  </form>
  <script type="text/javascript">
    var msg = document.getElementById('hMsg').value;
    document.getElementById('pMsg').appendChild(document.createTextNode(msg));
    if (msg != '') { alert(msg); }
  </script>
</body>
</html>
