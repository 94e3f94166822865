<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" CodeBehind="FM_viewLog_ajax.aspx.vb" Inherits="iFileManager.viewLog_ajax" %>
<!DOCTYPE html>
<html>
<head>
  <title>Access log rows</title>
  <script type="text/javascript">
    var shown = false;
    function showFilesInParent() {
      shown = true;
      if (window.parent && window.parent !== window && window.parent.showLog) window.parent.showLog(document.getElementById('dvResults').innerHTML);
    }
  </script>
</head>
<body>
  <form id="frmResults" runat="server">
    <div id="dvResults">
      <asp:Repeater id="rptResult" runat="server" EnableViewState="false">
        <HeaderTemplate><table id="tblLogs"><tr><th></th><th>User</th><th>Action</th><th>Date</th><th>Path</th><th>Details</th></tr></HeaderTemplate>
        <ItemTemplate>
          <tr class="logrow">
            <td><img src='<%# Eval("Icon") %>' alt='' /></td>
            <td class="user"><%# Server.HtmlEncode(Convert.ToString(Eval("User"))) %></td>
            <td class="action"><%# Eval("Action") %></td>
            <td class="date"><%# Eval("Datetime") %></td>
            <td class="path"><%# Server.HtmlEncode(Convert.ToString(Eval("Path"))) %></td>
            <td class="details"><%# Eval("Details") %></td>
          </tr>
        </ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
      </asp:Repeater>
      <asp:Label id="lblNoFiles" runat="server" Visible="false" Text="No access log rows match." />
    </div>
  </form>
  <script type="text/javascript">if (!shown) showFilesInParent();</script>
</body>
</html>
