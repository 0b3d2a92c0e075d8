Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Microsoft.Web.Services2

Namespace DocumentUtilService
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DocumentUtilSoap", [Namespace]:="http://sample.microsoft.com/DocumentUtil")>  _
    Public Class DocumentUtilWse
        Inherits Microsoft.Web.Services2.WebServicesClientProtocol
        
        ''' <summary>
        ''' The proxy derives from the WSE client protocol, which supplies the RequestSoapContext
        ''' that SaveReport uses for the DIME attachment and the addressing destination; SaveReport
        ''' constructs this class.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This constructor default is always replaced in SaveReport by the subscription's site
            ' URL before any call is made.
            Me.Url = "http://localhost:8081/SPSDocumentUtil/DocumentUtil.asmx"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sample.microsoft.com/DocumentUtil/UploadDocument", RequestNamespace:="http://sample.microsoft.com/DocumentUtil", ResponseNamespace:="http://sample.microsoft.com/DocumentUtil", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UploadDocument(ByVal info As DocInfo)
            ' Invoke serialises the DocInfo as a wrapped, literal SOAP body under the action named
            ' on the attribute and sends any attachments in the request context; the operation
            ' returns nothing, and server faults arrive as exceptions.
            Me.Invoke("UploadDocument", New Object() {info})
        End Sub
        
        '''<remarks/>
        Public Function BeginUploadDocument(ByVal info As DocInfo, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This starts the same upload without blocking; the IAsyncResult it returns must be
            ' passed to EndUploadDocument to complete the call.
            Return Me.BeginInvoke("UploadDocument", New Object() {info}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub EndUploadDocument(ByVal asyncResult As System.IAsyncResult)
            ' EndInvoke waits for the call to finish and rethrows any fault from the asynchronous
            ' upload.
            Me.EndInvoke(asyncResult)
        End Sub
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DocumentUtilSoap", [Namespace]:="http://sample.microsoft.com/DocumentUtil")>  _
    Public Class DocumentUtil
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This is a plain SOAP proxy for the same operation; without the WSE base class it has no
        ''' request context, so it cannot carry DIME attachments or addressing headers.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "http://localhost:8081/SPSDocumentUtil/DocumentUtil.asmx"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sample.microsoft.com/DocumentUtil/UploadDocument", RequestNamespace:="http://sample.microsoft.com/DocumentUtil", ResponseNamespace:="http://sample.microsoft.com/DocumentUtil", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UploadDocument(ByVal info As DocInfo)
            ' The DocInfo is serialised exactly as in DocumentUtilWse.UploadDocument, but without
            ' any attachment.
            Me.Invoke("UploadDocument", New Object() {info})
        End Sub
        
        '''<remarks/>
        Public Function BeginUploadDocument(ByVal info As DocInfo, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UploadDocument", New Object() {info}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub EndUploadDocument(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
    End Class
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://sample.microsoft.com/DocumentUtil")>  _
    Public Class DocInfo
        
        '''<remarks/>
        Public FileName As String
        
        '''<remarks/>
        Public Folder As String
        
        '''<remarks/>
        Public Version As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Any() As System.Xml.XmlElement
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public AnyAttr() As System.Xml.XmlAttribute
    End Class
End Namespace
