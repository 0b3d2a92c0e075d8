' Stand-in for the VSTO runtime (Microsoft.Office.Tools.Outlook and
' Microsoft.VisualStudio.Tools.Applications.Runtime), the loader of Outlook add-ins: the add-in's
' base class and the interfaces through which the loader starts it, with only the members that
' SalesOrderPrompt and the example host call.
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Namespace Microsoft.Office.Tools.Outlook
    ''' <summary>The add-in's view of the Outlook application that the loader hands it.</summary>
    Public Class Application
        Private ReadOnly _runtimeCallback As IRuntimeServiceProvider
        Private WithEvents _application As Interop.Outlook.Application

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler
        Public Event AdvancedSearchComplete(ByVal SearchObject As Interop.Outlook.Search)

        Public Sub New(ByVal RuntimeCallback As IRuntimeServiceProvider)
            _runtimeCallback = RuntimeCallback
        End Sub

        ''' <summary>Asks the loader for the Outlook application.</summary>
        Protected Sub BeginInit()
            Dim host As IHostItemProvider = _runtimeCallback.GetService(GetType(IHostItemProvider))
            _application = host.GetHostObject(GetType(Interop.Outlook.Application), "Application")
        End Sub

        Protected Sub EndInit()
        End Sub

        Protected Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Public Function ActiveExplorer() As Interop.Outlook.Explorer
            Return _application.ActiveExplorer()
        End Function

        Public Function AdvancedSearch(ByVal Scope As String, ByVal Filter As Object, ByVal SearchSubFolders As Object, ByVal Tag As Object) As Interop.Outlook.Search
            Return _application.AdvancedSearch(Scope, Filter, SearchSubFolders, Tag)
        End Function

        Private Sub _application_AdvancedSearchComplete(ByVal SearchObject As Interop.Outlook.Search) Handles _application.AdvancedSearchComplete
            RaiseEvent AdvancedSearchComplete(SearchObject)
        End Sub
    End Class
End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    ''' <summary>How the loader starts and stops the add-in.</summary>
    Public Interface IStartup
        Sub Initialize()
        Sub InitializeDataBindings()
        Sub FinishInitialization()
        Sub Shutdown()
    End Interface

    Public Interface IRuntimeServiceProvider
        Function GetService(ByVal serviceType As Type) As Object
    End Interface

    Public Interface IHostItemProvider
        Function GetHostObject(ByVal primaryType As Type, ByVal primaryCookie As String) As Object
    End Interface

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    ''' <summary>Marks the class that the loader creates.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal index As Integer)
        End Sub
    End Class
End Namespace
