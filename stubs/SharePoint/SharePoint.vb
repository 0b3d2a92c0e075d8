' Stand-in for SharePoint's object model (Microsoft.SharePoint), a host program that is not rebuilt
' here: only the members that DocumentUtil calls. A site is the web application's folder and a
' document library is a directory in it.

''' <summary>The site: the physical folder of the web application.</summary>
Public Class SPWeb
    Private ReadOnly _root As String

    Friend Sub New(ByVal root As String)
        _root = root
    End Sub

    Public Function GetFolder(ByVal strUrl As String) As SPFolder
        Return New SPFolder(strUrl, Path.Combine(_root, strUrl))
    End Function
End Class

Public Class SPFolder
    Private ReadOnly _files As SPFileCollection

    Friend Sub New(ByVal url As String, ByVal directory As String)
        _files = New SPFileCollection(url, directory)
    End Sub

    Public ReadOnly Property Files() As SPFileCollection
        Get
            Return _files
        End Get
    End Property
End Class

Public Class SPFileCollection
    Private ReadOnly _url As String
    Private ReadOnly _directory As String

    Friend Sub New(ByVal url As String, ByVal directory As String)
        _url = url
        _directory = directory
    End Sub

    ''' <summary>Writes the bytes as the named file of the folder, which must exist.</summary>
    Public Function Add(ByVal urlOfFile As String, ByVal file As Byte(), ByVal overwrite As Boolean) As SPFile
        If Not Directory.Exists(_directory) Then
            Throw New DirectoryNotFoundException("The folder " & _url & " does not exist.")
        End If
        Dim target As String = Path.Combine(_directory, urlOfFile)
        If IO.File.Exists(target) AndAlso Not overwrite Then
            Throw New IOException("The file " & _url & "/" & urlOfFile & " already exists.")
        End If
        IO.File.WriteAllBytes(target, file)
        Return New SPFile()
    End Function
End Class

Public Class SPFile
    Friend Sub New()
    End Sub
End Class

Namespace WebControls
    Public Class SPControl
        ''' <summary>The site of the request: the folder of its web application.</summary>
        Public Shared Function GetContextWeb(ByVal context As System.Web.HttpContext) As SPWeb
            Return New SPWeb(context.Request.PhysicalApplicationPath)
        End Function
    End Class
End Namespace
