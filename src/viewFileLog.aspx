<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="viewFileLog.aspx.vb" Inherits="iFileManager.viewFileLog" %>
<!DOCTYPE html>
<html>
<head><title>File access log</title></head>
<body>
  <form id="frmLogs" runat="server">
    <h3><asp:Label id="lblItem" runat="server" Text="Access Logs" /></h3>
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
    <asp:Label id="lblNoLogs" runat="server" Visible="false" Text="There are no access logs." />
    <p><a href="javascript:window.close()">Close</a></p>
  </form>
</body>
</html>
