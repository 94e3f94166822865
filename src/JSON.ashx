<%@ WebHandler Language="C#" Class="iFileManager.JSON" %>
