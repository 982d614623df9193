<%@ Page Language="C#" AutoEventWireup="false" Inherits="CSharp.UnZip" %>
