' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), a host program that is
' not rebuilt here: an in-memory mail store with only the members that SalesOrderPrompt and the
' example host call.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlDefaultFolders
        olFolderInbox = 6
        olFolderContacts = 10
    End Enum

    Public Enum OlObjectClass
        olContact = 40
        olMail = 43
    End Enum

    Public Class Application
        Public ReadOnly Property Session As New [NameSpace]
        Private ReadOnly _explorer As New Explorer(Session)

        Public Event AdvancedSearchComplete(ByVal SearchObject As Search)

        Public Function ActiveExplorer() As Explorer
            Return _explorer
        End Function

        ''' <summary>
        ''' Runs a DASL filter of the form "property LIKE '%term%'" ('' standing for ') over the
        ''' items of the folder named in the scope, then raises AdvancedSearchComplete.
        ''' </summary>
        Public Function AdvancedSearch(ByVal Scope As String, ByVal Filter As Object, ByVal SearchSubFolders As Object, ByVal Tag As Object) As Search
            ' Unlike Outlook, which searches asynchronously and raises AdvancedSearchComplete
            ' later, this stub raises the event before returning. It also understands only a
            ' single "property LIKE '%term%'" filter, matched case-insensitively.
            Dim folderPath As String = Text.RegularExpressions.Regex.Match(Scope, "traversal of ""(.*)""").Groups(1).Value
            Dim condition As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Filter, "^(\S+) LIKE '%(.*)%'$")
            Dim term As String = condition.Groups(2).Value.Replace("''", "'")
            Dim results As New Results
            For Each item As OutlookItem In Session.FindFolder(folderPath).Items
                Dim value As String = item.GetProperty(condition.Groups(1).Value)
                If value IsNot Nothing AndAlso value.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then results.Add(item)
            Next
            Dim search As New Search With {.Tag = Tag, .Results = results}
            RaiseEvent AdvancedSearchComplete(search)
            Return search
        End Function
    End Class

    ''' <summary>The store: its top folders and every item and folder by EntryID.</summary>
    Public Class [NameSpace]
        Private ReadOnly _entries As New Dictionary(Of String, Object)
        Private ReadOnly _inbox As MAPIFolder
        Private ReadOnly _contacts As MAPIFolder

        Public Sub New()
            _inbox = New MAPIFolder(Me, "\\Personal Folders", "Inbox")
            _contacts = New MAPIFolder(Me, "\\Personal Folders", "Contacts")
        End Sub

        Friend Function Register(ByVal entry As Object) As String
            Dim id As String = Guid.NewGuid().ToString("N").ToUpperInvariant()
            _entries.Add(id, entry)
            Return id
        End Function

        Friend Function FindFolder(ByVal folderPath As String) As MAPIFolder
            Return _entries.Values.OfType(Of MAPIFolder)().First(Function(f) f.FullFolderPath = folderPath)
        End Function

        ''' <summary>
        ''' Any folder type other than Inbox gives Contacts in this stub, unlike Outlook, which
        ''' returns the folder of the requested type.
        ''' </summary>
        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return If(FolderType = OlDefaultFolders.olFolderInbox, _inbox, _contacts)
        End Function

        ''' <summary>
        ''' EntryIDStore is ignored here because there is one store, and an unknown ID throws
        ''' KeyNotFoundException.
        ''' </summary>
        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            Return _entries(EntryIDItem)
        End Function
    End Class

    Public Class MAPIFolder
        Friend ReadOnly Property Session As [NameSpace]
        Public ReadOnly Property Name As String
        Public ReadOnly Property FullFolderPath As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property Folders As New Folders(Me)
        Public ReadOnly Property Items As New Items(Me)

        Friend Sub New(ByVal session As [NameSpace], ByVal parentPath As String, ByVal name As String)
            Me.Session = session
            Me.Name = name
            FullFolderPath = parentPath & "\" & name
            EntryID = session.Register(Me)
        End Sub
    End Class

    Public Class Folders
        Inherits List(Of MAPIFolder)
        Private ReadOnly _parent As MAPIFolder

        Friend Sub New(ByVal parent As MAPIFolder)
            _parent = parent
        End Sub

        Public Overloads Function Add(ByVal Name As String) As MAPIFolder
            Dim folder As New MAPIFolder(_parent.Session, _parent.FullFolderPath, Name)
            MyBase.Add(folder)
            Return folder
        End Function
    End Class

    ''' <summary>The items of a folder; an item added here gets its EntryID.</summary>
    Public Class Items
        Inherits List(Of OutlookItem)
        Private ReadOnly _parent As MAPIFolder

        Friend Sub New(ByVal parent As MAPIFolder)
            _parent = parent
        End Sub

        ''' <summary>
        ''' Unlike Outlook's Items.Add, which creates a new item of a given type, this stub adds an
        ''' existing item and assigns its EntryID.
        ''' </summary>
        Public Overloads Sub Add(ByVal item As OutlookItem)
            item.EntryID = _parent.Session.Register(item)
            MyBase.Add(item)
        End Sub
    End Class

    Public MustInherit Class OutlookItem
        Public Property EntryID As String

        Public MustOverride ReadOnly Property [Class] As OlObjectClass

        ' The value of a DASL property, or Nothing where the item has none.
        Friend Overridable Function GetProperty(ByVal name As String) As String
            Return Nothing
        End Function
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Public ReadOnly Property Attachments As New Attachments

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olMail
    End Class

    Public Class ContactItem
        Inherits OutlookItem
        Public Property FullName As String
        Public Property CompanyName As String
        Public Property JobTitle As String
        Public Property BusinessAddressStreet As String
        Public Property BusinessAddressCity As String
        Public Property BusinessAddressState As String
        Public Property BusinessAddressPostalCode As String

        Public Overrides ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olContact

        ''' <summary>
        ''' Contacts answer only the company property (urn:schemas:contacts:o); any other DASL
        ''' property gives Nothing and never matches a search, unlike Outlook.
        ''' </summary>
        Friend Overrides Function GetProperty(ByVal name As String) As String
            Return If(name = "urn:schemas:contacts:o", CompanyName, Nothing)
        End Function
    End Class

    Public Class Attachments
        Private ReadOnly _list As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Public Function Item(ByVal Index As Integer) As Attachment
            Return _list(Index - 1)
        End Function

        ''' <summary>Attaches a copy of the file's contents.</summary>
        Public Function Add(ByVal Source As String) As Attachment
            Dim attachment As New Attachment(Path.GetFileName(Source), File.ReadAllBytes(Source))
            _list.Add(attachment)
            Return attachment
        End Function
    End Class

    Public Class Attachment
        Private ReadOnly _contents As Byte()
        Public ReadOnly Property FileName As String

        Friend Sub New(ByVal fileName As String, ByVal contents As Byte())
            Me.FileName = fileName
            _contents = contents
        End Sub

        ' Only linked attachments have a path; these are embedded.
        Public ReadOnly Property PathName As String = ""

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, _contents)
        End Sub
    End Class

    Public Class Search
        Public Property Tag As Object
        Public Property Results As Results
    End Class

    Public Class Results
        Inherits List(Of Object)

        ''' <summary>1-based, as Outlook's collections are.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
    End Class

    Public Class Selection
        Inherits Results
    End Class

    Public Class Explorers
    End Class

    Public Class Explorer
        Public ReadOnly Property Session As [NameSpace]
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Selection As New Selection
        Private _currentFolder As MAPIFolder

        Public Event FolderSwitch()
        Public Event SelectionChange()

        Friend Sub New(ByVal session As [NameSpace])
            Me.Session = session
        End Sub

        ''' <summary>Opening a folder clears the selection.</summary>
        Public Property CurrentFolder As MAPIFolder
            Get
                Return _currentFolder
            End Get
            Set(ByVal value As MAPIFolder)
                _currentFolder = value
                RaiseEvent FolderSwitch()
                Selection.Clear()
                RaiseEvent SelectionChange()
            End Set
        End Property

        Public Sub AddToSelection(ByVal Item As Object)
            Selection.Add(Item)
            RaiseEvent SelectionChange()
        End Sub
    End Class
End Namespace
