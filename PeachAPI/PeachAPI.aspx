<%@ Page Language="C#" AutoEventWireup="false" Inherits="PeachAPI.PeachAPI" %>
