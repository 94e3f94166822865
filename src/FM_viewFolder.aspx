<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FM_viewFolder.aspx.vb" Inherits="iFileManager.FM_viewFolder" %>
<!DOCTYPE html>
<html>
<head>
  <title>Browse folders</title>
  <style type="text/css">#dvFiles a:not([href]) { display: none; }</style>
  <script type="text/javascript">
    function openPopup(url) { window.open(url, 'fmpop', 'width=600,height=450,resizable=yes,scrollbars=yes'); }
    function gotoFolder(path, reload) {
      document.getElementById('hDir').value = path;
      if (reload) location.href = 'FM_viewFolder.aspx?RootID=' + encodeURIComponent(document.getElementById('hRoot').value) + '&path=' + encodeURIComponent(path);
    }
    function showList(method, url, body) {
      var x = new XMLHttpRequest();
      x.open(method, url, true);
      x.onload = function () { document.getElementById('dvFiles').innerHTML = x.responseText; };
      if (body) x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
      x.send(body);
    }
    function loadFiles(canView) {
      if (!canView) { showList('GET', 'viewFolder_ajax.aspx?nopermission=1', null); return; }
      showList('POST', 'viewFolder_ajax.aspx', 'RootID=' + encodeURIComponent(document.getElementById('hRoot').value) + '&Path=' + encodeURIComponent(document.getElementById('hDir').value));
    }
    function folderMissing() { showList('GET', 'viewFolder_ajax.aspx?missing=1', null); }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <input type="hidden" id="hRoot" runat="server" />
    <input type="hidden" id="hDir" runat="server" />
    <input type="hidden" id="hMode" runat="server" />
    <input type="hidden" id="hUploadUrl" runat="server" />
    <input type="hidden" id="hNewFUrl" runat="server" />
    <p><asp:Label id="lblCurrDir" runat="server" /></p>
    <table>
      <tr>
        <td id="tb_Upload" runat="server"><a href="javascript:openPopup(document.getElementById('hUploadUrl').value)">Upload</a></td>
        <td id="tb_NewF" runat="server"><a href="javascript:openPopup(document.getElementById('hNewFUrl').value)">New folder</a></td>
        <td id="tb_Rename" runat="server"><ig:RedirectLinkButton id="btnRenameThis" runat="server" Target="fmpop" Text="Rename this folder" /></td>
        <td id="tb_Settings" runat="server"><ig:RedirectLinkButton id="btnSettings" runat="server" Target="fmpop" Text="Permissions" /></td>
        <td>Sort by
          <asp:DropDownList id="listSortBy" runat="server" AutoPostBack="true">
            <asp:ListItem Value="NameAsc" Text="Name (A-Z)" />
            <asp:ListItem Value="NameDesc" Text="Name (Z-A)" />
            <asp:ListItem Value="ModifiedAsc" Text="Modified (oldest first)" />
            <asp:ListItem Value="ModifiedDesc" Text="Modified (newest first)" />
            <asp:ListItem Value="Type" Text="Type" />
            <asp:ListItem Value="SizeAsc" Text="Size (smallest first)" />
            <asp:ListItem Value="SizeDesc" Text="Size (largest first)" />
          </asp:DropDownList>
        </td>
      </tr>
    </table>
    <div id="dvUploadFloat" runat="server"></div>
    <div id="dvCannotUpload" runat="server">You may not upload files to this folder.</div>
    <div id="dvNewFFloat" runat="server"></div>
    <div id="dvCannotNewF" runat="server">You may not create folders here.</div>
    <div id="dvHelpFloat" runat="server"></div>
    <div id="dvFiles"></div>
    <asp:DataGrid id="dgFiles" runat="server" />
    <asp:Label id="lblNoFiles" runat="server" Visible="false" />
  </form>
</body>
</html>
