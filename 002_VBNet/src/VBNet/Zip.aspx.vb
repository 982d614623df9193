' Builds User.zip in this page's folder from Index.aspx, two code-behind files, everything under
' bin and the .dll files under Free, using a COM zip object created by its ProgId. The order
' matters: set RootDir and IsKeepPaths, clear the list, add files and folders, and only then call
' ZipTo. The result, with a link on success, and the component's descriptive properties are
' written to the response. The UnZip page extracts the same file name from its folder.
Imports ibqsZip
Namespace VBNet

Public Class Zip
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
        ' CreateObject needs the ibqsZip component (here its stand-in in bin) under this ProgId.
        Dim Zip As ibqsZip.ibqsZipObject = CreateObject("ibqsZip.ibqsZipObject")
        Dim f1, f2, f As String
        Dim Dir As String = Server.MapPath(".") & "\"
        Zip.RootDir = Dir              '设置文件查找的根目录
        Zip.IsKeepPaths = True          '设置是否记录文件所在的路径
        ' Empties the list first so that ZipTo packs only the entries added below.
        Zip.ClearFilesList()
        f = Dir & "Index.aspx"
        f1 = Dir & "Zip.aspx.vb"      '需要压缩的文件名，可以指定绝对目录,也可以是相对于RootDir的相对目录
        f2 = Dir & "UnZip.aspx.vb"    ' 同 f1: 需要压缩的文件名，可以指定绝对目录,也可以是相对于RootDir的相对目录
        Zip.AddFile(f)             ' 将文件加到文件列表中
        Zip.AddFile(f1)
        Zip.AddFile(f2)
        Zip.AddDir(Dir & "bin", "*.*", True) '将要压缩的目录加入到文件列表中
        ' Unlike bin, which takes every file, Free contributes only files matching *.dll.
        Zip.AddDir(Dir & "Free", "*.dll", True)
        Dim DstFile As String = Dir & "User.zip"
        Zip.Password = ""                           '设置压缩密码
        If Zip.ZipTo(DstFile) = True Then ' 将文件压缩到 DstFile
            ' The relative link points beside the page, which is where DstFile was written.
            Response.Write("压缩文件成功!点击<a href='User.zip'>这里</a>打开压缩文件.")
        Else
            Response.Write("压缩文件失败!<br>错误信息:" & Zip.Message)
        End If
        Response.Write("<br>")
        Response.Write("<br>")
        Response.Write("<br>软件名称：" & Zip.Software)        '显示软件的名称
        Response.Write("<br>软件作者：" & Zip.Author)        '显示软件的作者
        Response.Write("<br>软件版本：" & Zip.Version)        '显示软件的版本
        Response.Write("<br>公司网站：" & Zip.Website)        '显示软件的网站
        ' Close is called only after every property has been read.
        Zip.Close()
        Zip = Nothing
    End Sub

End Class

End Namespace
