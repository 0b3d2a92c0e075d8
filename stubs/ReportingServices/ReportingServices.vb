' Stand-in for the Reporting Services extension interfaces (Microsoft.ReportingServices.Interfaces):
' Report Server, Report Manager and the report renderer are host programs that are not rebuilt
' here. Only the members that the delivery extension calls or implements.

Public Class Setting
    Public Property Name As String
    Public Property Value As String
    Public Property Field As String
    Public Property [Error] As String
    Public Property [ReadOnly] As Boolean
    Public Property Required As Boolean
End Class

Public Class RenderedOutputFile
    Public Property Data As Stream
End Class

''' <summary>A report whose rendering the host has already made: the file it is created with.</summary>
Public Class Report
    Private ReadOnly _renderedFile As String

    Public Sub New(ByVal renderedFile As String)
        _renderedFile = renderedFile
    End Sub

    Public Function Render(ByVal renderFormat As String, ByVal deviceInfo As String) As RenderedOutputFile()
        If renderFormat <> "PDF" Then Throw New NotSupportedException("Rendering format " & renderFormat & " is not available.")
        Return {New RenderedOutputFile With {.Data = New MemoryStream(File.ReadAllBytes(_renderedFile))}}
    End Function
End Class

''' <summary>One firing of a subscription; Save keeps the status as the host stores it.</summary>
Public Class Notification
    Public Property Status As String
    Public Property UserData As Setting()
    Public Property Report As Report
    Public Property SavedStatus As String

    Public Sub Save()
        SavedStatus = Status
    End Sub
End Class

Public Interface IDeliveryReportServerInformation
End Interface

Public Interface IExtension
    ReadOnly Property ExtensionSettings As Setting()
End Interface

Public Interface IDeliveryExtension
    Function Deliver(ByVal notification As Notification) As Boolean
    WriteOnly Property IsPrivilegedUser As Boolean
    WriteOnly Property ReportServerInformation As IDeliveryReportServerInformation
    Function ValidateUserData(ByVal settings As Setting()) As Setting()
    ReadOnly Property LocalizedName As String
    Sub SetConfiguration(ByVal configuration As String)
End Interface

Public Interface ISubscriptionBaseUIUserControl
    ReadOnly Property LocalizedName As String
    Sub SetConfiguration(ByVal configuration As String)
    ReadOnly Property Description As String
    WriteOnly Property IsPrivilegedUser As Boolean
    WriteOnly Property ReportServerInformation As IDeliveryReportServerInformation
    Property UserData As Setting()
    Function Validate() As Boolean
End Interface
