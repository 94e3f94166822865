<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Settings_Roots.aspx.vb" Inherits="iFileManager.FMSettings_Roots" %>
<!DOCTYPE html>
<html>
<head><title>Roots</title></head>
<body>
  <form id="Form1" runat="server">
    <h1>Roots</h1>
    <p><asp:Label id="lblMsg" runat="server" /></p>
    <asp:DataGrid id="dgRoots" runat="server" AutoGenerateColumns="false" DataKeyField="RootID" CellPadding="3">
      <Columns>
        <asp:TemplateColumn HeaderText="Name">
          <ItemTemplate><asp:Label id="lblRootName" runat="server" Text='<%# Eval("RootName") %>' /></ItemTemplate>
          <EditItemTemplate><asp:TextBox id="txtRootName" runat="server" Text='<%# Eval("RootName") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Folder on the server">
          <ItemTemplate><asp:Label id="lblRootPath" runat="server" Text='<%# Eval("RootPath") %>' /></ItemTemplate>
          <EditItemTemplate><asp:TextBox id="txtRootPath" runat="server" Columns="50" Text='<%# Eval("RootPath") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:EditCommandColumn ButtonType="PushButton" EditText="Edit" UpdateText="Update" CancelText="Cancel" />
        <asp:TemplateColumn>
          <ItemTemplate><asp:Button id="btnResync" runat="server" Text="Resync" CommandName="resync" CommandArgument='<%# Eval("RootID") %>' /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
          <ItemTemplate><ig:RedirectButton id="btnPermissions" runat="server" Text="Root Permissions" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
          <ItemTemplate><asp:Button id="btnDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument='<%# Eval("RootID") %>' /></ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <h2>Add a root</h2>
    <p>
      Name <asp:TextBox id="txtNewRootName" runat="server" />
      Folder on the server <asp:TextBox id="txtNewRootPath" runat="server" Columns="50" />
      <asp:Button id="btnAdd" runat="server" Text="Add" />
    </p>
    <p><asp:Button id="btnUpdate" runat="server" Text="Refresh file type lookup" /></p>
    <p><a href="FMHome.aspx">Home</a></p>
  </form>
</body>
</html>
