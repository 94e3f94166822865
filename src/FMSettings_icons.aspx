<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FMSettings_icons.aspx.vb" Inherits="iFileManager.FMSettings_icons" %>
<!DOCTYPE html>
<html>
<head><title>File types</title></head>
<body>
  <form id="Form1" runat="server">
    <h1>File types</h1>
    <p>The file type is the lower-case extension with its dot (e.g. .pdf), or default, folder or root.
       The description is written as <i>Text|icon file</i>, e.g. PDF Document|pdf.gif.</p>
    <asp:DataGrid id="dgFileTypes" runat="server" AutoGenerateColumns="false" CellPadding="3">
      <Columns>
        <asp:TemplateColumn HeaderText="File type">
          <ItemTemplate><asp:Label id="lblFileType" runat="server" Text='<%# Eval("FileType") %>' /></ItemTemplate>
          <EditItemTemplate><asp:TextBox id="txtFileType" runat="server" Text='<%# Eval("FileType") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Description">
          <ItemTemplate><asp:Label id="lblDesc" runat="server" Text='<%# Eval("Description") %>' /></ItemTemplate>
          <EditItemTemplate><asp:TextBox id="txtDesc" runat="server" Columns="40" Text='<%# Eval("Description") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:EditCommandColumn ButtonType="PushButton" EditText="Edit" UpdateText="Update" CancelText="Cancel" />
        <asp:TemplateColumn>
          <ItemTemplate><asp:Button id="btnDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument='<%# Eval("FileType") %>' /></ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <h2>Add a file type</h2>
    <p>
      File type <asp:TextBox id="txtNewFileType" runat="server" Columns="10" />
      Description <asp:TextBox id="txtNewDesc" runat="server" Columns="40" />
      <asp:Button id="btnAdd" runat="server" Text="Add" />
    </p>
    <p><asp:Button id="btnUpdate" runat="server" Text="Refresh file type lookup" /> (the file lists use the lookup; refresh it after changes)</p>
    <p><a href="FMHome.aspx">Home</a></p>
  </form>
</body>
</html>
