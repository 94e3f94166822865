<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" CodeBehind="viewFolder_ajax.aspx.vb" Inherits="iFileManager.viewFolder_ajax" %>
<asp:DataGrid id="dgFiles" runat="server" AutoGenerateColumns="false" EnableViewState="false">
  <Columns>
    <asp:BoundColumn DataField="Icon" DataFormatString="<img src='{0}' alt='' />" />
    <asp:BoundColumn DataField="Link" HeaderText="Name" />
    <asp:BoundColumn DataField="Size" HeaderText="Size" />
    <asp:BoundColumn DataField="Desc" HeaderText="Type" />
    <asp:BoundColumn DataField="Modified" HeaderText="Modified" />
    <asp:HyperLinkColumn DataNavigateUrlField="RLink" Text="Rename" Target="fmpop" />
    <asp:HyperLinkColumn DataNavigateUrlField="MLink" Text="Move" Target="fmpop" />
    <asp:HyperLinkColumn DataNavigateUrlField="DLink" Text="Delete" Target="fmpop" />
    <asp:HyperLinkColumn DataNavigateUrlField="SLink" Text="Permissions" Target="fmpop" />
    <asp:HyperLinkColumn DataNavigateUrlField="LLink" Text="Log" Target="fmpop" />
  </Columns>
</asp:DataGrid>
<asp:Panel id="pnlNoFiles" runat="server"><asp:Label id="lblNoFiles" runat="server" Text="This folder is empty." /></asp:Panel>
