<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="uploadFile.aspx.vb" Inherits="iFileManager.uploadFile" %>
<!DOCTYPE html>
<html>
<head>
  <title>Upload File</title>
  <asp:Literal id="LitCss" runat="server" />
  <telerik:RadStyleSheetManager id="RadStyleSheetManager1" runat="server" />
  <script type="text/javascript">
    function closeUploadFloater(refresh) {
      if (window.parent && window.parent !== window && window.parent.closeUploadFloater) { window.parent.closeUploadFloater(refresh); }
      else { window.close(); }
    }
    function toggleRename() {
      var chk = document.getElementById('chkRename'), dv = document.getElementById('dvNewName');
      if (dv) { dv.style.display = (chk && chk.checked) ? '' : 'none'; }
    }
    function init_UploadAnotherFile() {
      var chk = document.getElementById('chkRename');
      if (chk) { chk.checked = false; }
      var txt = document.getElementById('txtNewNameOnUpload');
      if (txt) { txt.value = ''; }
      toggleRename();
    }
  </script>
</head>
<body>
  <form id="Form1" runat="server">
    <telerik:RadScriptManager id="RadScriptManager1" runat="server" />
    <telerik:RadProgressManager id="RadProgressManager1" runat="server" />
    <p><asp:Label id="lblCurrDir" runat="server" /></p>

    <div id="dvNoPermission" runat="server">
      <p>You do not have permission to upload files to this folder.</p>
    </div>

    <div id="dvUpload" runat="server">
      <p><asp:Label id="lblUploadError" runat="server" EnableViewState="false" /></p>
      <p>File: <telerik:RadUpload id="RadUploadFM" runat="server" /></p>
      <telerik:RadProgressArea id="RadProgressAreaFM" runat="server" />
      <p><asp:CheckBox id="chkRename" runat="server" Text="Upload under a new name" /></p>
      <div id="dvNewName" style="display:none">
        New name (without extension): <asp:TextBox id="txtNewNameOnUpload" runat="server" />
      </div>
      <p>
        <asp:Button id="btnUpload" runat="server" Text="Upload" />
        <asp:Button id="btnBack" runat="server" Text="Cancel" />
      </p>
      <script type="text/javascript">toggleRename();</script>
    </div>

    <div id="dvReplace" runat="server">
      <p>A file with the same name already exists in this folder.</p>
      <table>
        <tr>
          <td>Existing file:</td>
          <td><asp:Image id="imgExistingFile" runat="server" /></td>
          <td><asp:Label id="lblExistingFile" runat="server" /><br /><asp:Literal id="litExistingFile" runat="server" /></td>
        </tr>
        <tr>
          <td>Uploaded file:</td>
          <td><asp:Image id="imgNewFile" runat="server" /></td>
          <td><asp:Literal id="litNewFile" runat="server" /></td>
        </tr>
      </table>
      <p>
        <asp:Button id="btnReplace" runat="server" Text="Replace the existing file" />
        <asp:Button id="btnNoReplace" runat="server" Text="Keep both (rename the uploaded file)" />
        <ic:SingleClickConfirmationButton id="btnCfmDelete" runat="server" Text="Cancel upload" ConfirmText="Cancel this upload?" />
      </p>
    </div>

    <div id="dvRename" runat="server">
      <p>A file named <asp:Label id="lblNewFile" runat="server" /> already exists. Please choose another name for the uploaded file.</p>
      <p><asp:TextBox id="txtNewnameOnConflict" runat="server" /><asp:Label id="lblExt" runat="server" /></p>
      <p><asp:Label id="lblRenameError" runat="server" EnableViewState="false" /></p>
      <p>
        <asp:Button id="btnRename" runat="server" Text="Save under this name" />
        <ic:SingleClickConfirmationButton id="btnCfmDelete2" runat="server" Text="Cancel upload" ConfirmText="Cancel this upload?" />
      </p>
    </div>

    <div id="dvOk" runat="server">
      <p>The file <asp:Label id="lblOkFile" runat="server" /> was uploaded successfully.</p>
      <p><asp:Button id="btnAnotherFile" runat="server" Text="Upload another file" /></p>
    </div>

    <div id="dvCancelled" runat="server">
      <p>The upload was cancelled.</p>
      <p>
        <asp:Button id="btnAnotherFile2" runat="server" Text="Upload another file" />
        <asp:Button id="btnBack2" runat="server" Text="Back" />
      </p>
    </div>

    <div id="dvError" runat="server">
      <p><asp:Label id="lblErrorMsg" runat="server" /></p>
      <p><asp:Button id="btnAnotherFile3" runat="server" Text="Upload another file" /></p>
    </div>

    <input type="hidden" id="hMode" runat="server" />
    <p><asp:Button id="btnCancel" runat="server" Text="Cancel" /></p>
  </form>
</body>
</html>
