<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FM_viewLog.aspx.vb" Inherits="iFileManager.FM_viewLog" %>
<!DOCTYPE html>
<html>
<head>
  <title>Access log</title>
  <script type="text/javascript">
    function showLog(html) { document.getElementById('dvLog').innerHTML = html; }
  </script>
</head>
<body>
  <h1>Access log</h1>
  <form id="frmLog" method="post" action="FM_viewLog_ajax.aspx" target="ifLog">
    <table>
      <tr><td>File name</td><td><input type="text" name="File" /></td></tr>
      <tr><td>Root ID</td><td><input type="text" name="RootID" /></td></tr>
      <tr><td>Folder (e.g. \Docs)</td><td><input type="text" name="Path" /></td></tr>
      <tr><td>User</td><td><input type="text" name="LoginID" /></td></tr>
      <tr><td>Action</td><td><select name="Action">
        <option value="">(any)</option>
        <option value="U">Upload</option>
        <option value="D">Download</option>
        <option value="MF">Move/Rename File</option>
        <option value="MD">Move/Rename Directory</option>
        <option value="XF">Delete File</option>
        <option value="XD">Delete Directory</option>
      </select></td></tr>
      <tr><td>From (yyyy-mm-dd)</td><td><input type="text" name="StartDate" /></td></tr>
      <tr><td>To (yyyy-mm-dd)</td><td><input type="text" name="EndDate" /></td></tr>
      <tr><td>Order by</td><td><select name="OrderBy">
        <option value="d">Date</option>
        <option value="a">Action</option>
        <option value="u">User</option>
        <option value="p">Folder</option>
        <option value="f">File name</option>
      </select>
      <select name="Order">
        <option value="d">Descending</option>
        <option value="a">Ascending</option>
      </select></td></tr>
    </table>
    <input type="submit" value="Search" />
  </form>
  <iframe name="ifLog" id="ifLog" style="display:none"></iframe>
  <div id="dvLog"></div>
  <form id="frmSearch" runat="server">
    <input type="hidden" id="hFileName" runat="server" />
    <input type="hidden" id="hPhraseInFile" runat="server" />
    <input type="hidden" id="hPlaceToSearch" runat="server" />
    <asp:Label id="lblNoFiles" runat="server" Visible="false" />
    <div id="dvHelpFloat" runat="server"></div>
  </form>
</body>
</html>
