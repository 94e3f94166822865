<%@ WebHandler Language="C#" Class="iFileManager.FileUpload" %>
