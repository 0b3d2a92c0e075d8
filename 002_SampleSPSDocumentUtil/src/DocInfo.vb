' Holds a document's file name, folder and version as XML-serializable data, keeping any
' unrecognized XML content.
Imports System.Xml.Serialization

<XmlTypeAttribute(Namespace:="http://sample.microsoft.com/DocumentUtil")> _
Public Class DocInfo
    Public FileName As String
    Public Folder As String
    Public Version As String

    ''' <summary>
    ''' Child elements and attributes not matched above land in these arrays during deserialization
    ''' and are written back out.
    ''' </summary>
    <XmlAnyElementAttribute()> _
    Public UnknownElements() As System.Xml.XmlElement
    <XmlAnyAttributeAttribute()> _
    Public UnknownAttributes() As System.Xml.XmlAttribute
End Class
