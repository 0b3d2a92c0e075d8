' Stand-in for the Office command bars (Microsoft.Office.Core), part of the Outlook host program:
' menus of popups and buttons with only the members that SalesOrderPrompt and the example host call.

Namespace Microsoft.Office.Core
    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Class CommandBars
        Public ReadOnly Property ActiveMenuBar As New CommandBar
    End Class

    Public Class CommandBar
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Inherits List(Of CommandBarControl)

        ''' <summary>Adds a button or a popup at the end.</summary>
        Public Overloads Function Add(Optional ByVal Type As Object = MsoControlType.msoControlButton, Optional ByVal Id As Object = Nothing,
                                      Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing,
                                      Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As CommandBarControl = If(Type = MsoControlType.msoControlPopup, New CommandBarPopup(), New CommandBarButton())
            control.Owner = Me
            MyBase.Add(control)
            Return control
        End Function
    End Class

    Public Class CommandBarControl
        Friend Owner As CommandBarControls
        Public Property Caption As String
        Public Property Visible As Boolean
        Public Property Enabled As Boolean = True
        Public Property Tag As String

        Public Sub Delete()
            Owner.Remove(Me)
        End Sub

        ''' <summary>Does what a click does.</summary>
        Public Overridable Sub Execute()
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Overrides Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class
End Namespace
