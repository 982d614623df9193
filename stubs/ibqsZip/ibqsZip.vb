' Stand-in for the ibqsZip COM component, which can't be had here: the members that the Zip and
' UnZip pages call, doing the work with System.IO.Compression. It has no encryption.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression

Namespace ibqsZip

''' <summary>
''' Collects file paths through AddFile and AddDir into one list, which ZipTo then packs into a new
''' archive, naming entries relative to RootDir when IsKeepPaths is set; UnZipTo extracts an archive
''' into a folder. Both are read as properties and give True, or False with the reason left in
''' Message; a non-empty Password makes them fail at once. ClearFilesList and Close empty the list.
''' </summary>
Public Interface ibqsZipObject
    Property RootDir As String
    Property IsKeepPaths As Boolean
    Property Password As String
    ReadOnly Property Message As String
    ReadOnly Property Software As String
    ReadOnly Property Author As String
    ReadOnly Property Version As String
    ReadOnly Property Website As String
    ReadOnly Property ZipTo(ByVal file As String) As Object
    ReadOnly Property UnZipTo(ByVal file As String, ByVal dir As String) As Object
    Sub ClearFilesList()
    Sub AddFile(ByVal file As String)
    Sub AddDir(ByVal dir As String, ByVal pattern As String, ByVal subfolders As Boolean)
    Sub Close()
End Interface

<System.Runtime.InteropServices.ProgId("ibqsZip.ibqsZipObject")>
Public Class ibqsZipObjectClass
    Implements ibqsZipObject

    Private ReadOnly files As New List(Of String)
    Private _message As String = ""

    Public Property RootDir As String = "" Implements ibqsZipObject.RootDir
    Public Property IsKeepPaths As Boolean Implements ibqsZipObject.IsKeepPaths
    Public Property Password As String = "" Implements ibqsZipObject.Password

    Public ReadOnly Property Message As String Implements ibqsZipObject.Message
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property Software As String Implements ibqsZipObject.Software
        Get
            Return "ibqsZip stand-in"
        End Get
    End Property

    Public ReadOnly Property Author As String Implements ibqsZipObject.Author
        Get
            Return "this project (stubs/ibqsZip)"
        End Get
    End Property

    Public ReadOnly Property Version As String Implements ibqsZipObject.Version
        Get
            Return "1.0"
        End Get
    End Property

    Public ReadOnly Property Website As String Implements ibqsZipObject.Website
        Get
            Return "none: stubs/ibqsZip/ibqsZip.vb"
        End Get
    End Property

    ' Paths may come with Windows separators.
    Private Shared Function Local(ByVal path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Public Sub ClearFilesList() Implements ibqsZipObject.ClearFilesList
        files.Clear()
    End Sub

    Public Sub AddFile(ByVal file As String) Implements ibqsZipObject.AddFile
        files.Add(Local(file))
    End Sub

    Public Sub AddDir(ByVal dir As String, ByVal pattern As String, ByVal subfolders As Boolean) Implements ibqsZipObject.AddDir
        dir = Local(dir)
        If Directory.Exists(dir) Then
            files.AddRange(Directory.GetFiles(dir, pattern, If(subfolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)))
        End If
    End Sub

    Public ReadOnly Property ZipTo(ByVal file As String) As Object Implements ibqsZipObject.ZipTo
        Get
            If Password <> "" Then Return Fail("passwords are not supported")
            Dim root As String = Path.GetFullPath(Path.Combine(Local(RootDir), "."))
            If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar
            For Each f As String In files
                If Not IO.File.Exists(f) Then Return Fail("file not found: " & f)
            Next
            Try
                Using archive As ZipArchive = ZipFile.Open(Local(file), ZipArchiveMode.Create)
                    For Each f As String In files
                        Dim full As String = Path.GetFullPath(f)
                        Dim name As String = Path.GetFileName(full)
                        If IsKeepPaths AndAlso full.StartsWith(root) Then name = full.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c)
                        archive.CreateEntryFromFile(full, name)
                    Next
                End Using
            Catch ex As Exception
                Return Fail(ex.Message)
            End Try
            Return True
        End Get
    End Property

    Public ReadOnly Property UnZipTo(ByVal file As String, ByVal dir As String) As Object Implements ibqsZipObject.UnZipTo
        Get
            If Password <> "" Then Return Fail("passwords are not supported")
            Try
                Using archive As ZipArchive = ZipFile.OpenRead(Local(file))
                    For Each entry As ZipArchiveEntry In archive.Entries
                        If entry.Name = "" Then Continue For
                        Dim target As String = Path.Combine(Local(dir), If(IsKeepPaths, entry.FullName, entry.Name))
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        entry.ExtractToFile(target, True)
                    Next
                End Using
            Catch ex As Exception
                Return Fail(ex.Message)
            End Try
            Return True
        End Get
    End Property

    Private Function Fail(ByVal reason As String) As Boolean
        _message = reason
        Return False
    End Function

    Public Sub Close() Implements ibqsZipObject.Close
        files.Clear()
    End Sub
End Class

End Namespace
