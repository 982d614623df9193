<%@ Application Language="C#" Inherits="VBNet.Global" %>
