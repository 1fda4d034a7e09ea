<%@ Page Language="C#" AutoEventWireup="false" Inherits="eWebEditorServer.download_aspx" %>
