' Extracts User.zip from this page's folder into a User subfolder through a COM zip object created
' by its ProgId, then writes the outcome and the component's descriptive properties into the
' response. User.zip is the archive the Zip page writes to its own folder, so unless it already
' exists here, extraction fails and the component's Message is shown.
Imports ibqsZip
Namespace VBNet

Public Class UnZip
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
        Dim Zip As ibqsZip.ibqsZipObject = CreateObject("ibqsZip.ibqsZipObject")
        ' MapPath(".") gives the physical folder of this page, and the trailing backslash lets
        ' file and folder names be appended directly.
        Dim sDir As String = Server.MapPath(".") & "\"
        Zip.IsKeepPaths = True          '设置是否记录文件所在的路径
        Dim SrcFile As String = sDir & "User.zip"
        Dim DstDir As String = sDir & "User\"          '解压缩的目标目录
        Zip.Password = ""                           '设置需要解压缩文件的密码
        If Zip.UnZipTo(SrcFile, DstDir) = True Then ' 将文件解压缩到 DstDir
            Response.Write("文件解压缩成功!")
        Else
            Response.Write("文件解压缩失败!<br>错误信息:" & Zip.Message)
        End If
        Response.Write("<br>")
        Response.Write("<br>")
        Response.Write("<br>软件名称：" & Zip.Software)        '显示软件的名称
        Response.Write("<br>软件作者：" & Zip.Author)        '显示软件的作者
        Response.Write("<br>软件版本：" & Zip.Version)        '显示软件的版本
        Response.Write("<br>公司网站：" & Zip.Website)        '显示软件的网站
        ' Close is called only after the last property read.
        Zip.Close()
        Zip = Nothing
    End Sub

End Class

End Namespace
