' Runs the DocumentUtil web service over HTTP on the test host in three cases: uploads that carry
' the document as a DIME attachment, a plain SOAP call without one, and an upload into a folder
' that does not exist. Each result is checked either on disk under the site folder or through the
' SOAP fault that comes back.
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services2.Dime
Imports Sample.SPSLibraryDelivery.DocumentUtilService
Imports Xunit

' Against the host that test.sh starts (host.sh), through part 003's proxies.
Public Class DocumentUtilTests
    Const ServiceUrl As String = "http://127.0.0.1:8081/_vti_bin/DocumentUtil.asmx"
    ''' <summary>
    ''' Three levels above the test binaries' folder; an upload to folder F is looked for at
    ''' Site/F/Q3.pdf.
    ''' </summary>
    Shared ReadOnly Site As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../site")

    Private Shared Sub Upload(ByVal folder As String, ByVal bytes As Byte())
        Dim service As New DocumentUtilWse With {.Url = ServiceUrl}
        ' The bytes travel as one DIME attachment in the request's SOAP context, while the DocInfo
        ' names only the file and the folder.
        service.RequestSoapContext.Attachments.Add(New DimeAttachment("application/pdf", TypeFormat.MediaType, New MemoryStream(bytes)))
        service.UploadDocument(New DocInfo With {.FileName = "Q3.pdf", .Folder = folder})
    End Sub

    <Fact>
    Public Sub DimeUploadStoresTheBytesAndReplacesThem()
        ' The first upload stores five bytes, so the second upload of 1001 bytes (0 to 255,
        ' repeating) matches on disk only if it replaced the file rather than kept or appended to
        ' it.
        Upload("Shared Documents", {1, 2, 3, 4, 5})
        Dim bytes As Byte() = Enumerable.Range(0, 1001).Select(Function(i) CByte(i Mod 256)).ToArray()
        Upload("Shared Documents", bytes)
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(Site, "Shared Documents/Q3.pdf")))
    End Sub

    <Fact>
    Public Sub PlainSoapCallWithoutAttachmentGetsFault()
        Dim service As New DocumentUtil With {.Url = ServiceUrl}
        Dim fault As SoapException = Assert.Throws(Of SoapException)(Sub() service.UploadDocument(New DocInfo With {.FileName = "Q3.pdf", .Folder = "Shared Documents"}))
        Assert.Contains("No attachments were sent with the message.", fault.Message)
    End Sub

    <Fact>
    Public Sub MissingFolderGetsFaultAndNothingIsWritten()
        Assert.Throws(Of SoapException)(Sub() Upload("Missing Library", {1}))
        Assert.False(File.Exists(Path.Combine(Site, "Missing Library/Q3.pdf")))
    End Sub
End Class
