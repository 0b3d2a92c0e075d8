Option Strict On
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.IO             ' for Stream operations below
Imports System.Web
Imports System.Web.Services    
Imports System.Web.HttpContext
Imports System.Web.Services.Protocols
Imports Microsoft.SharePoint

' Used to call SharePoint object model
Imports Microsoft.SharePoint.WebControls

' Used to handle SOAP attachments
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Messaging

<System.Web.Services.WebService(Namespace:="http://sample.microsoft.com/DocumentUtil")> _
Public Class DocumentUtil
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    'Required by the Web Services Designer 
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    'Do not modify the following procedure
    'using the Web Services Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    <WebMethod()> _
         Public Sub UploadDocument(ByVal info As DocInfo)
        '
        ' Ensure the request is a SOAP request
        '
        If Microsoft.Web.Services2.RequestSoapContext.Current Is Nothing Then
            Throw New System.ApplicationException("Only SOAP requests are permitted.")
        End If
        '
        ' Ensure a file attachment is present in the SOAP message
        '
        If Microsoft.Web.Services2.RequestSoapContext.Current.Attachments.Count = 0 Then
            Throw New System.ApplicationException("No attachments were sent with the message.")
        End If
        '
        ' Open a reader to the attachment
        '
        Dim reader As BinaryReader
        Try
            Dim spFileContents As Byte() = Nothing
            reader = New BinaryReader(Microsoft.Web.Services2.RequestSoapContext.Current.Attachments(0).Stream)
            '
            ' Read the contents into an array of bytes
            '
            spFileContents = reader.ReadBytes(CInt(reader.BaseStream.Length))
            '
            ' Connect to the SharePoint web with the SharePoint Object Model
            '
            Dim spWeb As SPWeb = SPControl.GetContextWeb(Context)

            Dim spFolder As SPFolder = spWeb.GetFolder(info.Folder)

            spFolder.Files.Add(info.FileName, spFileContents, True)
            reader.Close()

        Catch ex As Exception
            If reader IsNot Nothing Then reader.Close()
            Throw ex
        End Try
    End Sub

End Class
