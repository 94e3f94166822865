<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="viewResult_internal.aspx.vb" Inherits="iFileManager.viewResult_internal" %>
<!DOCTYPE html>
<html>
<head>
  <title>Search results</title>
  <script type="text/javascript">
    var shown = false, ready = false;
    function readyForSearch() {
      ready = true;
      if (window.parent && window.parent !== window && window.parent.searchReady) window.parent.searchReady();
    }
    function showFilesInParent() {
      shown = true;
      if (window.parent && window.parent !== window && window.parent.showResults) window.parent.showResults(document.getElementById('dvResults').innerHTML);
    }
  </script>
</head>
<body>
  <form id="frmSearch" runat="server">
    <input type="hidden" id="hPlaceToSearch" runat="server" />
    <input type="hidden" id="hFileName" runat="server" />
    <input type="hidden" id="hPhraseInFile" runat="server" />
    <input type="hidden" id="hRootID" runat="server" />
    <input type="hidden" id="hPath" runat="server" />
    <input type="hidden" id="hSearchType" runat="server" />
    <div id="dvResults">
      <asp:Repeater id="rptResult" runat="server" EnableViewState="false">
        <HeaderTemplate><table id="tblResults"><tr><th></th><th>Name</th><th>Folder</th><th>Size</th><th>Type</th><th>Modified</th><th>Rank</th></tr></HeaderTemplate>
        <ItemTemplate>
          <tr class="hit">
            <td><img src='<%# Eval("Icon") %>' alt='' /></td>
            <td class="name"><%# Eval("Link") %><br /><span class="summary"><%# Eval("Summary") %></span></td>
            <td class="path"><%# Server.HtmlEncode(Convert.ToString(Eval("Path"))) %></td>
            <td class="size"><%# Eval("Size") %></td>
            <td class="desc"><%# Eval("Desc") %></td>
            <td class="modified"><%# Eval("Modified") %></td>
            <td class="rank"><%# Eval("Rank") %></td>
          </tr>
        </ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
      </asp:Repeater>
      <asp:DataGrid id="dgFiles" runat="server" Visible="false" />
      <asp:Label id="lblNoFiles" runat="server" Visible="false" Text="No files were found." />
    </div>
  </form>
  <script type="text/javascript">if (!ready && !shown) showFilesInParent();</script>
</body>
</html>
