<%@ Page Language="C#" AutoEventWireup="false" Inherits="VBNet.Zip" %>
