Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.ComVisible(False), _
 Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 System.Security.Permissions.PermissionSetAttribute(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisApplication
    Inherits Microsoft.Office.Tools.Outlook.Application
    Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
   Private RuntimeCallback As Microsoft.VisualStudio.Tools.Applications.Runtime.IRuntimeServiceProvider

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
   Private HostItemHost As Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
   Private DataHost As Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New(ByVal RuntimeCallback As Microsoft.VisualStudio.Tools.Applications.Runtime.IRuntimeServiceProvider)
        MyBase.New(RuntimeCallback)
        Me.RuntimeCallback = RuntimeCallback
    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub Initialize() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.Initialize

        HostItemHost = CType(RuntimeCallback.GetService(GetType(Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider)), Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider)
        DataHost = CType(RuntimeCallback.GetService(GetType(Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider)), Microsoft.VisualStudio.Tools.Applications.Runtime.ICachedDataProvider)

        Globals.ThisApplication = Me
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
        Me.BeginInitialization()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub FinishInitialization() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.FinishInitialization

        Me.OnStartup()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeDataBindings() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.InitializeDataBindings

        Me.BindToData()
        Me.EndInitialization()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Overrides Sub OnShutdown() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IStartup.Shutdown

        MyBase.OnShutdown()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeCachedData()

        If (DataHost Is Nothing) Then
            Return
        End If

        If DataHost.IsCacheInitialized Then
            DataHost.FillCachedData(Me)
        End If

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeData()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BindToData()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StartCaching(ByVal MemberName As String)

        DataHost.StartCaching(Me, MemberName)

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub StopCaching(ByVal MemberName As String)

        DataHost.StopCaching(Me, MemberName)

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function IsCached(ByVal MemberName As String) As Boolean

        Return DataHost.IsCached(Me, MemberName)

    End Function

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub BeginInitialization()

        Me.BeginInit()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub EndInitialization()

        Me.EndInit()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeControls()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Sub InitializeComponents()

    End Sub

    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
     System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean

        Return DataHost.NeedsFill(Me, MemberName)

    End Function

End Class
