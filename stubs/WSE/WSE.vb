' Stand-in for WSE 2.0 (Microsoft.Web.Services2), which can't be had here: only the members that
' parts 002 and 003 call. A client call with attachments goes out as one DIME message (the SOAP
' envelope first, then a record for each attachment); on the server, DimeHttpModule decodes such a
' message, hands the envelope to the asmx handler and the attachments to RequestSoapContext.Current.
Imports Microsoft.Web.Services2.Attachments
Imports Microsoft.Web.Services2.Dime

''' <summary>The attachments and addressing headers of one SOAP message.</summary>
Public Class SoapContext
    Public ReadOnly Property Attachments As New AttachmentCollection
    Public ReadOnly Property Addressing As New Addressing.AddressingHeaders
End Class

Public NotInheritable Class RequestSoapContext
    ''' <summary>
    ''' The context of the SOAP request being served: Nothing outside a request and for a request
    ''' that is not SOAP.
    ''' </summary>
    Public Shared ReadOnly Property Current As SoapContext
        Get
            Dim http As HttpContext = HttpContext.Current
            If http Is Nothing Then Return Nothing
            Dim context As SoapContext = http.Items(GetType(SoapContext))
            If context Is Nothing AndAlso http.Request.Headers("SOAPAction") IsNot Nothing Then
                context = New SoapContext
                http.Items(GetType(SoapContext)) = context
            End If
            Return context
        End Get
    End Property
End Class

''' <summary>A SOAP client whose calls carry the attachments of its RequestSoapContext.</summary>
Public Class WebServicesClientProtocol
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    Public ReadOnly Property RequestSoapContext As New SoapContext

    Protected Overrides Function GetWebRequest(ByVal uri As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(uri)
        If RequestSoapContext.Attachments.Count = 0 Then Return request
        Return New DimeWebRequest(request, RequestSoapContext.Attachments)
    End Function
End Class

''' <summary>
''' Takes the envelope that the client protocol writes and sends it, with the attachments, as one
''' DIME message through the inner request.
''' </summary>
Friend Class DimeWebRequest
    Inherits WebRequest

    Private ReadOnly _inner As WebRequest
    Private ReadOnly _attachments As AttachmentCollection
    Private ReadOnly _envelope As New MemoryStream

    Friend Sub New(ByVal inner As WebRequest, ByVal attachments As AttachmentCollection)
        _inner = inner
        _attachments = attachments
    End Sub

    Public Overrides Property Method As String
        Get
            Return _inner.Method
        End Get
        Set(ByVal value As String)
            _inner.Method = value
        End Set
    End Property

    Public Overrides Property Headers As WebHeaderCollection
        Get
            Return _inner.Headers
        End Get
        Set(ByVal value As WebHeaderCollection)
            _inner.Headers = value
        End Set
    End Property

    ' The envelope's content type is replaced by application/dime when the message is sent.
    Public Overrides Property ContentType As String

    Public Overrides Property Credentials As ICredentials
        Get
            Return _inner.Credentials
        End Get
        Set(ByVal value As ICredentials)
            _inner.Credentials = value
        End Set
    End Property

    Public Overrides Property Timeout As Integer
        Get
            Return _inner.Timeout
        End Get
        Set(ByVal value As Integer)
            _inner.Timeout = value
        End Set
    End Property

    Public Overrides ReadOnly Property RequestUri As Uri
        Get
            Return _inner.RequestUri
        End Get
    End Property

    Public Overrides Function GetRequestStream() As Stream
        Return _envelope
    End Function

    Public Overrides Function GetResponse() As WebResponse
        _inner.ContentType = "application/dime"
        Dim records As New List(Of DimeAttachment)
        records.Add(New DimeAttachment("http://schemas.xmlsoap.org/soap/envelope/", TypeFormat.AbsoluteUri, New MemoryStream(_envelope.ToArray())))
        records.AddRange(_attachments)
        Using body As Stream = _inner.GetRequestStream()
            DimeFormat.Write(body, records)
        End Using
        Return _inner.GetResponse()
    End Function
End Class

Namespace Addressing
    Public Class AddressingHeaders
        Public Property Destination As EndpointReference
    End Class

    Public Class EndpointReference
        Public ReadOnly Property Address As Uri

        Public Sub New(ByVal address As Uri)
            Me.Address = address
        End Sub
    End Class
End Namespace

Namespace Attachments
    Public Class AttachmentCollection
        Inherits System.Collections.ObjectModel.Collection(Of DimeAttachment)
    End Class
End Namespace

Namespace Dime
    ''' <summary>How a DIME record's TYPE field is to be read (the TYPE_T field).</summary>
    Public Enum TypeFormat
        Unchanged = 0
        MediaType = 1
        AbsoluteUri = 2
        Unknown = 3
        None = 4
    End Enum

    Public Class DimeAttachment
        Public ReadOnly Property Type As String
        Public ReadOnly Property TypeFormat As TypeFormat
        Public ReadOnly Property Stream As Stream

        Public Sub New(ByVal type As String, ByVal typeFormat As TypeFormat, ByVal stream As Stream)
            Me.Type = type
            Me.TypeFormat = typeFormat
            Me.Stream = stream
        End Sub
    End Class

    ''' <summary>
    ''' The DIME message format: records of a 12-byte header (version 1 and the MB, ME and CF
    ''' flags; TYPE_T; OPTIONS, ID and TYPE lengths of 16 bits and DATA length of 32 bits, big
    ''' endian), then the options, id, type and data, each padded to four bytes.
    ''' </summary>
    Friend Module DimeFormat
        Sub Write(ByVal output As Stream, ByVal records As IList(Of DimeAttachment))
            For i As Integer = 0 To records.Count - 1
                Dim id As Byte() = Text.Encoding.ASCII.GetBytes("uuid:" & Guid.NewGuid().ToString())
                Dim type As Byte() = Text.Encoding.ASCII.GetBytes(records(i).Type)
                Dim data As New MemoryStream
                records(i).Stream.Position = 0
                records(i).Stream.CopyTo(data)
                Dim header(11) As Byte
                header(0) = CByte(&H8 Or If(i = 0, 4, 0) Or If(i = records.Count - 1, 2, 0))
                header(1) = CByte(records(i).TypeFormat << 4)
                header(4) = CByte(id.Length >> 8) : header(5) = CByte(id.Length And &HFF)
                header(6) = CByte(type.Length >> 8) : header(7) = CByte(type.Length And &HFF)
                For b As Integer = 0 To 3
                    header(8 + b) = CByte((data.Length >> (24 - 8 * b)) And &HFF)
                Next
                output.Write(header, 0, 12)
                WritePadded(output, id)
                WritePadded(output, type)
                WritePadded(output, data.ToArray())
            Next
        End Sub

        Private Sub WritePadded(ByVal output As Stream, ByVal field As Byte())
            output.Write(field, 0, field.Length)
            output.Write(New Byte(2) {}, 0, (4 - field.Length Mod 4) Mod 4)
        End Sub

        Function Read(ByVal input As Stream) As List(Of DimeAttachment)
            Dim records As New List(Of DimeAttachment)
            Dim header As Byte()
            Do
                header = ReadPadded(input, 12)
                Dim optionsLength As Integer = header(2) << 8 Or header(3)
                Dim idLength As Integer = header(4) << 8 Or header(5)
                Dim typeLength As Integer = header(6) << 8 Or header(7)
                Dim dataLength As Integer = CInt(header(8)) << 24 Or CInt(header(9)) << 16 Or CInt(header(10)) << 8 Or header(11)
                ReadPadded(input, optionsLength)
                ReadPadded(input, idLength)
                Dim type As String = Text.Encoding.ASCII.GetString(ReadPadded(input, typeLength), 0, typeLength)
                Dim data As Byte() = ReadPadded(input, dataLength)
                records.Add(New DimeAttachment(type, CType(header(1) >> 4, TypeFormat), New MemoryStream(data, 0, dataLength)))
            Loop Until (header(0) And 2) <> 0
            Return records
        End Function

        ' Reads a field and its padding; throws when the message ends early.
        Private Function ReadPadded(ByVal input As Stream, ByVal length As Integer) As Byte()
            Dim field(length + (4 - length Mod 4) Mod 4 - 1) As Byte
            Dim done As Integer = 0
            While done < field.Length
                Dim count As Integer = input.Read(field, done, field.Length - done)
                If count = 0 Then Throw New EndOfStreamException("The DIME message ends early.")
                done += count
            End While
            Return field
        End Function
    End Module
End Namespace

Namespace Messaging
    ''' <summary>
    ''' Decodes a DIME request (Content-Type application/dime): the asmx handler reads the
    ''' envelope of the first record, RequestSoapContext.Current holds the other records.
    ''' Registered in the web application's web.config.
    ''' </summary>
    Public Class DimeHttpModule
        Implements IHttpModule

        Public Sub Init(ByVal application As HttpApplication) Implements IHttpModule.Init
            AddHandler application.BeginRequest, AddressOf BeginRequest
        End Sub

        Private Sub BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
            Dim http As HttpContext = CType(sender, HttpApplication).Context
            If Not http.Request.ContentType.StartsWith("application/dime") Then Return
            Dim context As New SoapContext
            http.Items(GetType(SoapContext)) = context
            http.Request.Filter = New DimeRequestStream(http.Request.Filter, context)
            http.Request.ContentType = "text/xml; charset=utf-8"
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>Gives the envelope of the DIME message that it decodes at its first Read.</summary>
    Friend Class DimeRequestStream
        Inherits Stream

        Private ReadOnly _inner As Stream
        Private ReadOnly _context As SoapContext
        Private _envelope As Stream

        Friend Sub New(ByVal inner As Stream, ByVal context As SoapContext)
            _inner = inner
            _context = context
        End Sub

        Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            If _envelope Is Nothing Then
                Dim records As List(Of DimeAttachment) = DimeFormat.Read(_inner)
                _envelope = records(0).Stream
                For i As Integer = 1 To records.Count - 1
                    _context.Attachments.Add(records(i))
                Next
            End If
            Return _envelope.Read(buffer, offset, count)
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = False

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
