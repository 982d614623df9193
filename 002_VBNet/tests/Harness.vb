Imports System.Diagnostics
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms

' Form1 works in the process's current folder, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Serves the Visual Basic site 002_VBNet/src/VBNet with the project's host.sh while the tests run.</summary>
Public Class SiteHost
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
    Public Shared ReadOnly Site As String = Path.Combine(Root, "002_VBNet", "src", "VBNet")
    Private Const Port As Integer = 8092
    Private ReadOnly host As Process

    Public Sub New()
        host = Process.Start(New ProcessStartInfo("bash", $"""{Root}/host.sh"" ""{Site}"" {Port}") With {.UseShellExecute = False})
        For i = 1 To 60
            Try
                GetText("/Index.aspx")
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    ''' <summary>The response's body and content type.</summary>
    Public Function [Get](ByVal path As String) As (Body As Byte(), Type As String)
        Using client As New WebClient
            Dim body = client.DownloadData($"http://127.0.0.1:{Port}{path}")
            Return (body, client.ResponseHeaders("Content-Type"))
        End Using
    End Function

    Public Function GetText(ByVal path As String) As String
        Return Text.Encoding.UTF8.GetString([Get](path).Body)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", host.Id.ToString()).WaitForExit()
        host.WaitForExit()
    End Sub
End Class

<CollectionDefinition("VBNet site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteHost)
End Class

''' <summary>
''' Shows Form1 as the program does, in a new working folder that holds the test CSD pair, and clicks
''' its buttons; each message box that a click shows is read and dismissed.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As New VBNet.Form1

    Public Sub New()
        Directory.CreateDirectory(Folder)
        For Each f In Directory.GetFiles(Path.Combine(SiteHost.Root, "002_VBNet", "work"), "CSD_*")
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Environment.CurrentDirectory = Folder
        form.Show()
    End Sub

    ''' <summary>Clicks the button of that name; returns each message box it showed, in order.</summary>
    Public Function Click(ByVal button As String) As List(Of (Caption As String, Text As String))
        Dim shown As New List(Of (Caption As String, Text As String))
        Dim textField = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList()
                                           shown.Add((box.Text, CStr(textField.GetValue(box))))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            CType(GetType(VBNet.Form1).GetProperty(button, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Button).PerformClick()
        End Using
        Return shown
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        Environment.CurrentDirectory = SiteHost.Root
        Directory.Delete(Folder, True)
    End Sub
End Class
