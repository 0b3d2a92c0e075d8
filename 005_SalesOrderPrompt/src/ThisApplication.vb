Imports System
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Outlook
Imports Microsoft.VisualStudio.Tools.Applications

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Xsl

Partial Public NotInheritable Class ThisApplication

    Private WithEvents _Explorers As Explorers
    ''' <summary>
    ''' Declared WithEvents so the FolderSwitch and SelectionChange handlers below fire. It is set
    ''' once at startup to the active explorer, so only that window drives the menu state.
    ''' </summary>
    Private WithEvents _Explorer As Explorer

    Private _results As Outlook.Results
    ''' <summary>
    ''' The Customer cell value read from the attachment. It is the company text searched for, the
    ''' Tag that identifies the search, and the prefix of the output file name.
    ''' </summary>
    Private _searchTerm As String
    Private _taskFolder As Outlook.Explorer
    ''' <summary>
    ''' The folder whose EntryID the explorer handlers compare against to decide whether the menu
    ''' and buttons are enabled.
    ''' </summary>
    Private _SOPFolder As MAPIFolder

    ''' <summary>
    ''' The popup's Enabled flag gates the whole menu by folder, while the three buttons are gated
    ''' separately by the selection.
    ''' </summary>
    Private _topMenu As CommandBarPopup
    Private WithEvents _createLetter1 As CommandBarButton
    Private WithEvents _createLetter2 As CommandBarButton
    Private WithEvents _createLetter3 As CommandBarButton
    Private _menuBar As CommandBar

    ''' <summary>
    ''' Written by AdvancedSearchComplete and read by ProcessXMLAttachment to fetch the full
    ''' ContactItem, so the search must finish before processing starts.
    ''' </summary>
    Private _contactEntryID As String
    ''' <summary>
    ''' The temp file the click handler saves the attachment to. ProcessXMLAttachment loads it again
    ''' later, which relies on the order click, then search, then search-complete.
    ''' </summary>
    Private _attachmentPath As String
    ''' <summary>
    ''' The setting that names the letter stylesheet of the button clicked last, taken from its Tag.
    ''' </summary>
    Private _letterSetting As String

    ''' <summary>
    ''' The single item selected when SelectionChange last enabled the buttons. The click handler
    ''' reads its attachments.
    ''' </summary>
    Private WithEvents _mailTarget As MailItem

    Private _search As Search




    ''' <summary>
    ''' Runs for every completed advanced search. When more than one contact matches, the user picks
    ''' one in a modal dialog; a single match is taken directly. Either way the chosen EntryID feeds
    ''' ProcessXMLAttachment.
    ''' </summary>
    Private Sub ThisApplication_AdvancedSearchComplete(ByVal SearchObject As Microsoft.Office.Interop.Outlook.Search) Handles _
        Me.AdvancedSearchComplete

        'Create collection of ContactResult objects
        Dim contacts() As ContactResult = Nothing

        ' UseAdvancedSearch passed _searchTerm as the search Tag, so a search that finishes with
        ' any other tag is ignored here.
        If SearchObject.Tag = _searchTerm Then

            'Post the return of ContactItems
            'to ContactResultsForm object to 
            'display a list of customers to the user
            _results = SearchObject.Results
            If (_results.Count > 0) Then
                Dim c As ContactItem
                ' Outlook collections are 1-based, so the loop runs from 1 to Count; each contact
                ' takes the next array slot, so three contacts fill contacts(0) to contacts(2)
                ' whatever other items lie between them.
                For i As Integer = 1 To _results.Count
                    ' Only contact items are copied; other item classes in the results are passed
                    ' over.
                    If _results(i).Class = Outlook.OlObjectClass.olContact Then
                        c = _results(i)
                        'Add contact object to results array
                        ReDim Preserve contacts(If(contacts Is Nothing, 0, contacts.Length))
                        ' Only the name, company and EntryID are kept; the full contact is fetched
                        ' again by EntryID once one has been chosen.
                        contacts(contacts.Length - 1) = New ContactResult(c.FullName, c.CompanyName, c.EntryID)
                    End If
                Next
                ' Results without a contact leave nothing to write, as a search without results.
                If contacts Is Nothing Then Exit Sub
                'Show user contacts in dialog
                If contacts.Length > 1 Then
                    'Display the list of ContactItem objects to the user
                    Dim result As New ContactResultsForm(contacts)
                    'Set a modal dialog
                    result.ShowDialog()
                    'Keep the EntryID selected by the user
                    _contactEntryID = result.EntryID
                    'Now process the attachment
                    ProcessXMLAttachment()
                Else
                    ' With exactly one entry, for example Count = 1 giving Length 1, that contact
                    ' is used without showing the dialog.
                    _contactEntryID = contacts(0).EntryID
                    'Now process the attachment
                    ProcessXMLAttachment()
                End If
            End If

        End If

    End Sub
    Private Sub ThisApplication_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        _Explorer = Me.ActiveExplorer()
        ' Locates the SalesOrderPrompt subfolder of the Inbox once; its EntryID becomes the
        ' reference for the explorer handlers.
        _SOPFolder = OpenMAPIFolder()

        BuildTopMenu()

    End Sub

    Private Sub ThisApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

        ' Deleting the popup also removes the three buttons added inside it.
        RemoveTopMenu()
    End Sub

    ''' <summary>
    ''' Every control is added with Temporary:=True, so Office does not keep it in the menu bar
    ''' after the session. Everything starts disabled until the explorer handlers enable it.
    ''' </summary>
    Private Sub BuildTopMenu()
        _menuBar = Me.ActiveExplorer().CommandBars.ActiveMenuBar
        'Attempt to create the SOP top menu
        _topMenu = _menuBar.Controls.Add(Type:=MsoControlType.msoControlPopup, _
        Temporary:=True)

        'Set the menu constraints
        _topMenu.Caption = "SOP Add-in"
        _topMenu.Visible = True

        ' The buttons are children of the popup, so enabling or deleting the popup covers them
        ' too.
        _createLetter1 = _topMenu.Controls.Add(Type:=MsoControlType.msoControlButton, _
        Temporary:=True)

        _createLetter1.Caption = "Create Basic Letter"
        _createLetter1.Tag = "ProposalLetter"
        _createLetter1.Visible = True
        _createLetter1.Enabled = False

        _createLetter2 = _topMenu.Controls.Add(Type:=MsoControlType.msoControlButton, _
        Temporary:=True)

        _createLetter3 = _topMenu.Controls.Add(Type:=MsoControlType.msoControlButton, _
        Temporary:=True)

        _createLetter2.Caption = "Create Personal Letter"
        _createLetter2.Tag = "PersonalLetter"
        _createLetter2.Visible = True
        _createLetter2.Enabled = False

        _createLetter3.Caption = "Create Premiere Letter"
        _createLetter3.Tag = "PremiereLetter"
        _createLetter3.Visible = True
        _createLetter3.Enabled = False
        ' The popup stays disabled until FolderSwitch sees the SalesOrderPrompt folder.
        _topMenu.Enabled = False

    End Sub

    Private Sub RemoveTopMenu()
        _topMenu.Delete()
    End Sub

    ''' <summary>
    ''' Fetches the chosen contact and turns the attachment into plain XML with the ExcelExport
    ''' stylesheet. It then adds the salesAgent node from CurrentUser.xml and a customer node built
    ''' from the contact, and applies the letter stylesheet of the clicked button to write the
    ''' letter into DocStore.
    ''' </summary>
    Private Sub ProcessXMLAttachment()
        Dim letterWriter As XmlTextWriter = Nothing
        Try

            'You have 2 ways of getting the unique entry id for the selected contact, 
            'that may be used to retrieve the contact information.  Start by getting 
            'the EntryID of a folder and use an enumerator to loop through contacts 
            'until the desired one is found.  This option is not recommended with large n 
            'umber of contacts.  Two alternatives are to use the search functionality or 
            'do a query against the Items collection. Both options return a filtered set 
            'of contacts and thus increases performance for large number of Contact objects. 
            Dim customer As ContactItem = _
            CType(ActiveExplorer.Session.GetItemFromID(_contactEntryID), ContactItem)

            'Create a new DOM doc
            Dim agentDoc As New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities referenced by the
            ' attachment.
            agentDoc.XmlResolver = Nothing

            'Load the attachment XML payload into the DOM object
            agentDoc.Load(_attachmentPath)

            'Set up the namespace manager for handling the Excel default table
            Dim nsmgr As New XmlNamespaceManager(agentDoc.NameTable)
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

            'Implement the transformer to alter the Attachment XML
            Dim xmlupdate As New XmlDocument
            ' This one transform object is loaded twice: first with ExcelExport, later with the
            ' letter stylesheet, and the second Load replaces the first stylesheet.
            Dim xslt As New XslCompiledTransform

            'Set up the transformation, conver the ExcelExport.xml
            'Convert to namespace identified XML

            xslt.Load(My.Settings("ExcelExport").ToString)

            'Implement a writer object
            Dim writer As New StringWriter

            'Execute the tranform
            xslt.Transform(agentDoc, Nothing, writer)

            'Load the string into the newly transformed XML
            xmlupdate.LoadXml(writer.ToString)

            'Get a reference to the root element in the new document
            Dim el As XmlNode = xmlupdate.DocumentElement

            'Load the salesAgent from the CurrentUser.xml file
            Dim currentDoc As New XmlDocument
            With currentDoc
                ' SelectSingleNode("salesAgent") on the document matches only a root element named
                ' salesAgent. If the file has another root, it returns Nothing, ImportNode throws,
                ' and the error reaches the message box.
                .Load(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\SOP\CurrentUser.xml")
            End With

            'Import the sales agent node into the document
            Dim imported As XmlNode = xmlupdate.ImportNode(currentDoc.SelectSingleNode("salesAgent"), True)

            'Set the imported node as a child of the DOM element node
            el.PrependChild(imported)

            'Created the new customer contact information node
            Dim custNode As XmlNode = xmlupdate.CreateNode(XmlNodeType.Element, "customer", "")
            ' Each field becomes a child element whose text is set through InnerText, so
            ' characters like & or < in contact data are escaped in the XML.
            custNode.AppendChild(AddXMLElement(xmlupdate, "contactName", customer.FullName))
            custNode.AppendChild(AddXMLElement(xmlupdate, "title", customer.JobTitle))
            custNode.AppendChild(AddXMLElement(xmlupdate, "companyName", customer.CompanyName))
            custNode.AppendChild(AddXMLElement(xmlupdate, "streetAddress", customer.BusinessAddressStreet))
            custNode.AppendChild(AddXMLElement(xmlupdate, "city", customer.BusinessAddressCity))
            custNode.AppendChild(AddXMLElement(xmlupdate, "region", customer.BusinessAddressState))
            ' Each PrependChild inserts at the front, so after both calls the root's children
            ' begin with customer, then salesAgent, then the transformed attachment content.
            custNode.AppendChild(AddXMLElement(xmlupdate, "postalcode", customer.BusinessAddressPostalCode))

            'Now add the new contact node to the DOM
            el.PrependChild(custNode)

            'Transform the XML data in salesAgent
            xslt.Load(My.Settings(_letterSetting).ToString)
            ' The name is the search term, an underscore and today's date as yyyyMMdd, so a term
            ' Contoso gives Contoso_ followed by eight digits. A Nothing encoding makes
            ' XmlTextWriter write UTF-8.
            letterWriter = New XmlTextWriter(GetDocStorePath(_searchTerm + "_" + DateTime.Today.ToString("yyyyMMdd")), Nothing)

            'Execute the tranform
            xslt.Transform(xmlupdate, Nothing, letterWriter)
            ' Flushing and closing ensures the transformed output reaches the file and the file is
            ' released; Finally closes it too when the transform fails.
            letterWriter.Flush()
            letterWriter.Close()

        Catch ex As System.Exception
            ' Any failure in the pipeline only shows its message; nothing is rethrown to Outlook.
            MessageBox.Show(ex.Message)
        Finally
            If letterWriter IsNot Nothing Then letterWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Rejects names containing any invalid file-name character, such as a / in a company name, so
    ''' the name cannot add folders. It then appends the name directly to the DocStore setting,
    ''' which must therefore end with a path separator.
    ''' </summary>
    Private Function GetDocStorePath(ByVal fileName As String) As String
        If fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New ArgumentException("Invalid document name: " + fileName)
        End If
        Return My.Settings("DocStore").ToString + fileName
    End Function

    ''' <summary>
    ''' Creates the element with ParentDoc as its owner but leaves it unattached; the caller appends
    ''' it where it belongs.
    ''' </summary>
    Private Function AddXMLElement(ByRef ParentDoc As XmlDocument, ByVal ElementName As String, ByVal InnerText As String) As XmlNode
        Dim node As XmlNode = ParentDoc.CreateElement(ElementName)
        node.InnerText = InnerText
        Return node
    End Function

    ''' <summary>
    ''' The first step of the letter chain: it saves the first attachment, reads the Customer cell
    ''' and starts the search. The letter itself is produced later from AdvancedSearchComplete.
    ''' </summary>
    Private Sub _createLetter1_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles _createLetter1.Click
        _letterSetting = Ctrl.Tag
        Try
            If _mailTarget.Attachments.Count = 0 Then
                MessageBox.Show("E-mail message has no attachment to process")
                Exit Sub
            End If

            ' Attachments is 1-based; only the first attachment is processed.
            Dim att As Attachment = _mailTarget.Attachments.Item(1)
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing

            ' GetFileName strips any folder part from the attachment name, so the file lands
            ' directly in the temp folder.
            _attachmentPath = Path.GetTempPath() + Path.GetFileName(att.FileName())

            att.SaveAsFile(_attachmentPath)

            'Load the Attachment xml into a DOM object.  I'll
            'extract the Customer name value and use it as a
            'criteria to query the contacts collection
            doc.Load(_attachmentPath)

            Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(doc.NameTable)
            ' The ss prefix lets the XPath find the Cell whose NamedCell has ss:Name='Customer',
            ' step back up to that Cell and take the first child node of its Data. If no such cell
            ' exists, SelectSingleNode returns Nothing and reading Value throws, which ends in the
            ' message box below.
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

            'Load the customer company name into a string
            _searchTerm = doc.SelectSingleNode("/ss:Workbook/ss:Worksheet/ss:Table/ss:Row/ss:Cell/ss:NamedCell[@ss:Name='Customer']/../ss:Data/node()", nsmgr).Value

            ' The search runs asynchronously, so this handler returns and processing resumes in
            ' AdvancedSearchComplete.
            UseAdvancedSearch()

        Catch ex As System.Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    Private Sub ReadStream(ByVal att As Outlook.Attachment)
        Dim td As System.Text.Decoder = Nothing
        Dim fsStream As Stream = File.Open(att.PathName.ToString, FileMode.Open)
        Dim returnBytes() As Byte = New [Byte](fsStream.Length) {}
        Dim returnValue() As Char = New [Char](fsStream.Length) {}

        fsStream.Read(returnBytes, 1, fsStream.Length)
        Dim intLength As Integer = td.GetCharCount(returnBytes, 1, returnBytes.Length)
        td.GetType()

        td.GetChars(returnBytes, 1, returnBytes.Length, returnValue, 0)
        fsStream.Close()

    End Sub


    Private Sub _createLetter2_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles _createLetter2.Click
        _createLetter1_Click(Ctrl, CancelDefault)

    End Sub

    Private Sub _createLetter3_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles _createLetter3.Click
        _createLetter1_Click(Ctrl, CancelDefault)

    End Sub

    Private Sub MergeExcelExport()

    End Sub

    ''' <summary>
    ''' Checks only the direct subfolders of the default Inbox and compares names exactly against
    ''' SalesOrderPrompt; Nothing when there is no such folder.
    ''' </summary>
    Public Function OpenMAPIFolder() As MAPIFolder
        'Find the SalesOrderPrompt folder under the Inbox
        Dim subfolder As MAPIFolder = Nothing
        Dim inbox As MAPIFolder = ActiveExplorer.Session.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)

        For Each subfolder In inbox.Folders
            If subfolder.Name = "SalesOrderPrompt" Then
                Return subfolder
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares by EntryID, which identifies the folder whatever its display name or path.
    ''' </summary>
    Private Sub _Explorer_FolderSwitch() Handles _Explorer.FolderSwitch
        'Enable the menu only when the user is in
        'the SalesOrderPrompt folder

        If _SOPFolder IsNot Nothing AndAlso _Explorer.CurrentFolder.EntryID = _SOPFolder.EntryID Then
            _topMenu.Enabled = True

        Else
            _topMenu.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' The buttons are enabled only when the SalesOrderPrompt folder is open and exactly one mail
    ''' item is selected. Because And evaluates both operands, Selection.Count is read even outside
    ''' that folder.
    ''' </summary>
    Private Sub _Explorer_SelectionChange() Handles _Explorer.SelectionChange
        'Check if current folder is SalesOrderPrompt and if user 
        'selects one order item.  If so, enable the
        'menu options, otherwise disable them

        If _SOPFolder IsNot Nothing AndAlso _Explorer.CurrentFolder.EntryID = _SOPFolder.EntryID And _Explorer.Selection.Count = 1 AndAlso TypeOf _Explorer.Selection.Item(1) Is MailItem Then
            ' Captures the selected item so the click handler can use it after the selection
            ' changes.
            _mailTarget = _Explorer.Selection.Item(1)
            _createLetter1.Enabled = True
            _createLetter2.Enabled = True
            _createLetter3.Enabled = True
        Else
            _createLetter1.Enabled = False
            _createLetter2.Enabled = False
            _createLetter3.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a DASL filter that matches the term anywhere in the contact company property
    ''' urn:schemas:contacts:o. Single quotes are doubled, so O'Brien becomes O''Brien. The shallow
    ''' scope limits the search to the default Contacts folder without its subfolders.
    ''' </summary>
    Private Sub UseAdvancedSearch()

        'Open the addressbook folder in the top level
        Dim OutlookContacts As MAPIFolder = _
            ActiveExplorer.Session.GetDefaultFolder( _
            Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderContacts)

        ' A COMException from AdvancedSearch shows its own message; any other error shows the term
        ' being searched.
        Try
            'Reuse the query string for Advanced Search
            Dim searchQueryString As String = _
                String.Format("{0} LIKE '%{1}%'", _
                    "urn:schemas:contacts:o", Replace(_searchTerm, "'", "''"))
            'Reuse the query scope string to include the targeted folder
            'Specify no-recursion
            Dim SearchScope As String = _
                String.Format("SCOPE ('shallow traversal of ""{0}""')", _
                    OutlookContacts.FullFolderPath)

            'Passing a unique value as the SearchTag returned from
            'the AdvancedSearchComplete event so that the DASL
            'query and resulting code to be ran can be verified
            _search = AdvancedSearch(SearchScope, searchQueryString, True, _searchTerm)
        Catch ex As System.Runtime.InteropServices.COMException
            MessageBox.Show(ex.Message, "Search")

        Catch ex As System.Exception
            MessageBox.Show("There was an error looking for a customer:" + _searchTerm, "Search")
        End Try
    End Sub

End Class
