Imports System.Windows.Forms

<CLSCompliant(False)> _
Public Class ContactResultsForm
    ''' <summary>
    ''' Set when a row is selected or double-clicked. Deselecting or closing with the button keeps
    ''' the last selected id, and it stays Nothing if no row was ever selected.
    ''' </summary>
    Dim _entryID As String
    Dim _contactResults() As ContactResult

    Public ReadOnly Property EntryID() As String
        Get
            Return _entryID
        End Get
    End Property

    Friend Sub New(ByVal contactsResults() As ContactResult)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _contactResults = contactsResults

    End Sub

    Private Sub ContactResultsForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An empty array shows the "No contacts found" label and adds no rows.
        If _contactResults.Length = 0 Then
            Label1.Visible = True
            Exit Sub
        End If

        For Each result As ContactResult In _contactResults
            ' Sub-items follow the designer's column order: name, company, then the id in the
            ' zero-width third column, which is why the handlers read SubItems(2).
            Dim lvItem As New ListViewItem(result.ContactName, 0)
            lvItem.SubItems.Add(result.CompanyName)
            lvItem.SubItems.Add(result.EntryID)
            ListView1.Items.AddRange(New ListViewItem() {lvItem})
        Next
    End Sub

    Private Sub btnCloses_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloses.Click
        Close()
    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        _entryID = ListView1.SelectedItems(0).SubItems(2).Text
        Close()
    End Sub

    Private Sub ListView1_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles ListView1.ItemSelectionChanged
        ' This event also fires when a row is deselected, and then the count can be zero, so the
        ' previous id is kept rather than cleared.
        If ListView1.SelectedItems.Count > 0 Then
            _entryID = ListView1.SelectedItems(0).SubItems(2).Text
        End If
    End Sub
End Class
