<%@ Page Language="C#" AutoEventWireup="false" Inherits="RemoteServer.PeachOnlineServerPage" %>
