<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Error.aspx.vb" Inherits="iFileManager._error" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body>
  <form id="Form1" runat="server">
    <h1>Sorry, an error occurred</h1>
    <p>The error has been logged. <a href="FMHome.aspx">Back to the file manager</a></p>
  </form>
</body>
</html>
