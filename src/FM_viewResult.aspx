<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FM_viewResult.aspx.vb" Inherits="iFileManager.FM_viewResult" %>
<!DOCTYPE html>
<html>
<head>
  <title>Search files</title>
  <script type="text/javascript">
    function searchReady() { document.getElementById('btnSearch').disabled = false; }
    function showResults(html) { document.getElementById('dvResults').innerHTML = html; document.getElementById('btnSearch').disabled = false; }
    function doSearch() {
      var shell = document.getElementById('frmSearch');
      var inner = document.getElementById('ifSearch').contentWindow.document;
      document.getElementById('hFileName').value = shell.txtFileName.value;
      document.getElementById('hPhraseInFile').value = shell.txtPhrase.value;
      document.getElementById('hPlaceToSearch').value = shell.txtRootID.value + ':' + shell.txtPath.value;
      inner.getElementById('hFileName').value = shell.txtFileName.value;
      inner.getElementById('hPhraseInFile').value = shell.txtPhrase.value;
      inner.getElementById('hRootID').value = shell.txtRootID.value;
      inner.getElementById('hPath').value = shell.txtPath.value;
      inner.getElementById('hSearchType').value = shell.chkExact.checked ? 'true' : 'false';
      document.getElementById('btnSearch').disabled = true;
      document.getElementById('dvResults').innerHTML = 'Searching...';
      inner.forms[0].submit();
      return false;
    }
  </script>
</head>
<body>
  <h1>Search files</h1>
  <form id="frmSearch" runat="server" onsubmit="return doSearch();">
    <table>
      <tr><td>File name (* for any)</td><td><input type="text" name="txtFileName" /></td></tr>
      <tr><td>Phrase in file</td><td><input type="text" name="txtPhrase" /> <label><input type="checkbox" name="chkExact" /> exact phrase</label></td></tr>
      <tr><td>Root ID (empty: all roots)</td><td><input type="text" name="txtRootID" /></td></tr>
      <tr><td>Folder (e.g. \Docs)</td><td><input type="text" name="txtPath" /></td></tr>
    </table>
    <input type="hidden" id="hFileName" runat="server" />
    <input type="hidden" id="hPhraseInFile" runat="server" />
    <input type="hidden" id="hPlaceToSearch" runat="server" />
    <input type="submit" id="btnSearch" value="Search" disabled="disabled" />
    <asp:Label id="lblNoFiles" runat="server" Visible="false" />
    <div id="dvHelpFloat" runat="server"></div>
  </form>
  <iframe id="ifSearch" name="ifSearch" src="viewResult_internal.aspx" style="display:none"></iframe>
  <div id="dvResults"></div>
</body>
</html>
