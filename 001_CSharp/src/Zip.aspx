<%@ Page Language="C#" AutoEventWireup="false" Inherits="CSharp.Zip" %>
