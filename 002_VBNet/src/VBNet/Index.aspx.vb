' A Web Forms page whose code-behind only runs designer initialization at Init and does nothing at
' Load, so its markup renders unchanged.
Namespace VBNet

Public Class Index
    Inherits System.Web.UI.Page

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '设计器所需的方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

End Class

End Namespace
