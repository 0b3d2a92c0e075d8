<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals

        ''' <summary>
        ''' Holds the single ThisApplication instance that Initialize assigns at startup.
        ''' </summary>
        Private Shared _ThisApplication As ThisApplication

        <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
        Public Sub New()
        End Sub

        Friend Shared Property ThisApplication() As ThisApplication
            Get
                Return _ThisApplication
            End Get
            Set(ByVal value As ThisApplication)
                ' The first assignment is kept and any later one throws NotSupportedException, so
                ' the instance cannot be replaced once set.
                If _ThisApplication Is Nothing Then
                    _ThisApplication = value
                Else
                    Throw New NotSupportedException
                End If
            End Set
        End Property
    End Class
