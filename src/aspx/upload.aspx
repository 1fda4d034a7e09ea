<%@ Page Language="C#" ValidateRequest="false" AutoEventWireup="false" Inherits="eWebEditorServer.upload_aspx" %>
