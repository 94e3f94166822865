<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FM_editFolderPermissions.aspx.vb" Inherits="iFileManager.FM_editFolderPermissions" %>
<!DOCTYPE html>
<html>
<head>
  <title>Folder permissions</title>
  <script type="text/javascript">
    function closewindow() { window.close(); }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <h1><asp:Label id="lblPageTitle" runat="server" Text="Folder permissions" /></h1>
    <p>Folder: <asp:Label id="lblCurrDir" runat="server" /></p>
    <input type="hidden" id="hDir" runat="server" />
    <input type="hidden" id="hMode" runat="server" />
    <div id="dvSettings" runat="server">
      <p>Targets are lists of {Name}; tokens of users and groups, e.g. {jdoe};{Staff};</p>
      <table>
        <tr><td>View</td><td><ig:TargetPickerTextBox id="txtViewTarget" runat="server" Columns="60" /></td></tr>
        <tr><td>Add only</td><td><ig:TargetPickerTextBox id="txtAddOnlyTarget" runat="server" Columns="60" /></td></tr>
        <tr><td>Edit</td><td><ig:TargetPickerTextBox id="txtEditTarget" runat="server" Columns="60" /></td></tr>
        <tr><td>Security</td><td><ig:TargetPickerTextBox id="txtSecurityTarget" runat="server" Columns="60" /></td></tr>
      </table>
      <p><asp:CheckBox id="chkApplySub" runat="server" Text="Apply to sub-folders too" /></p>
      <p><ic:SingleClickConfirmationButton id="btnOK" runat="server" Text="Save" ConfirmText="Save these permissions?" /></p>
    </div>
    <div id="dvNoPermission" runat="server">
      <p>You do not have permission to change this folder's security settings.</p>
    </div>
    <div id="dvOk" runat="server">
      <p><asp:Label id="lblOkMsg" runat="server" /></p>
    </div>
    <div id="dvError" runat="server">
      <p><asp:Label id="lblErrMsg" runat="server" /></p>
    </div>
    <p>
      <asp:Button id="btnAgain" runat="server" Text="Edit again" />
      <input type="button" value="Close" onclick="closewindow();" />
    </p>
  </form>
</body>
</html>
