Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Microsoft.ReportingServices.Interfaces
Imports Microsoft.Web.Services2
Imports Microsoft.Web.Services2.Dime
Imports Microsoft.Web.Services2.Attachments

' class to store user data
Friend Class SubscriptionData

    ' name of the settings that store the user data
    Friend Const SITEURLSETTING As String = "SiteUrl"
    ''' <summary>
    ''' These constants are the keys under which the report server stores each subscription
    ''' value, and FromSettings, ToSettingArray, ExtensionSettings and ValidateUserData all
    ''' match on them, so renaming one orphans the values already saved under the old key.
    ''' </summary>
    Friend Const LIBRARYNAMESETTING As String = "LibraryName"
    Friend Const FILENAMESETTING As String = "FileName"
    Friend Const TIMESTAMPSETTING As String = "TimeStamp"
    ''' <summary>
    ''' This is the extension GenerateFileName appends to every uploaded file, and the same text
    ''' is shown as a label after the file name box so users know not to type it.
    ''' </summary>
    Friend Const FILEEXTENSION As String = ".pdf"

    ' stores the url of the topic
    Public siteUrl As String = String.Empty

    ' stores the name of the document library
    Public libraryName As String = String.Empty

    ' stores the name of the file
    Public fileName As String = String.Empty

    ''' <summary>
    ''' Members are stored by name, for example "DateAndTime", because ToSettingArray writes
    ''' ToString and FromSettings parses the name back; the dropdown is also bound to these
    ''' names, so renaming or removing a member breaks subscriptions already saved.
    ''' </summary>
    Public Enum TimeStampType
        None
        DateOnly
        DateAndTime
    End Enum

    ' stores the timestamp information
    Public timeStamp As TimeStampType = TimeStampType.None

    ' fills the data from settings sent by RS
    Public Sub FromSettings(ByVal settings() As Setting)
        ' Settings with unrecognised names are ignored, and absent ones leave the field
        ' defaults (empty strings and None); a Nothing array makes For Each throw.
        For Each setting As Setting In settings
            Select Case setting.Name
                Case SubscriptionData.SITEURLSETTING
                    Me.siteUrl = setting.Value
                Case SubscriptionData.LIBRARYNAMESETTING
                    Me.libraryName = setting.Value
                Case SubscriptionData.FILENAMESETTING
                    Me.fileName = setting.Value
                Case SubscriptionData.TIMESTAMPSETTING
                    ' Parsing ignores case, so "dateonly" gives DateOnly, while a name that is
                    ' not a member throws ArgumentException, which Deliver catches and writes
                    ' to the notification status.
                    Me.timeStamp = [Enum].Parse(GetType(TimeStampType), setting.Value, True)
            End Select
        Next
    End Sub

    ' creates settings from this data
    Public Function ToSettingArray() As Setting()
        ' Settings are added in the same order as the slots that ExtensionSettings defines:
        ' site, library, file name, time stamp.
        Dim settingList As New ArrayList()

        settingList.Add(CreateSetting(SubscriptionData.SITEURLSETTING, Me.siteUrl))

        settingList.Add(CreateSetting(SubscriptionData.LIBRARYNAMESETTING, Me.libraryName))

        settingList.Add(CreateSetting(SubscriptionData.FILENAMESETTING, Me.fileName))

        ' ToString gives the member name, which is the form FromSettings and the dropdown both
        ' expect.
        settingList.Add(CreateSetting(SubscriptionData.TIMESTAMPSETTING, Me.timeStamp.ToString()))

        ' Passing the element type makes ToArray build a real Setting array, which is what
        ' lets DirectCast succeed; an untyped ToArray returns Object() and the cast would
        ' fail.
        Return DirectCast(settingList.ToArray(GetType(Setting)), Setting())
    End Function

    ' creates a setting given a name and value
    Private Function CreateSetting(ByVal name As String, ByVal val As String) As Setting
        Dim setting As New Setting()

        setting.Name = name

        setting.Value = val

        Return setting
    End Function
End Class

''' <summary>
''' Subscription page control: Init builds a table of three text boxes and a time stamp
''' dropdown, the UserData setter loads a saved subscription into those controls, and the getter
''' reads them back into a Setting array.
''' </summary>
Public Class SPSLibraryDeliveryUIProvider
    Inherits WebControl
    Implements ISubscriptionBaseUIUserControl

    ' control and label names
    Friend Const SITEURLLABEL As String = "Enter Url of SPS Topic or WSS Team Site:"
    Friend Const LIBRARYNAMELABEL As String = "Name of Document Library:"
    Friend Const FILENAMELABEL As String = "File name for the report:"
    Friend Const TIMESTAMPLABEL As String = "Append TimeStamp to filename:"
    Friend Const TIMESTAMPWARNINGLABEL As String = "Warning: If no timestamp is applied to the filename, you must enbale versioning on the destination library if you wish to keep all delivered reports."

    ''' <summary>
    ''' Fixed child IDs let ASP.NET map posted form values back onto the same controls on
    ''' postback.
    ''' </summary>
    Friend Const SITEURLCONTROLID As String = "SITEURLTEXTBOX"
    Friend Const LIBRARYNAMECONTROLID As String = "LIBRARYNAMETEXTBOX"
    Friend Const FILENAMECONTROLID As String = "FILENAMETEXTBOX"
    Friend Const TIMESTAMPCONTROLID As String = "TIMESTAMPDROPDOWNLIST"

    ''' <summary>
    ''' These copies are written by the UserData setter so that Init can prefill the boxes; they
    ''' stay Nothing when no saved data was supplied, which yields empty boxes.
    ''' </summary>
    Private m_siteUrl As String = Nothing
    Private m_libraryName As String = Nothing
    Private m_fileName As String = Nothing
    ''' <summary>
    ''' Init preselects the dropdown from this value; the UserData setter copies it and also
    ''' selects the dropdown item directly, for when Init has already run.
    ''' </summary>
    Private m_timeStamp As SubscriptionData.TimeStampType = SubscriptionData.TimeStampType.None

    Private m_hasUserData As Boolean = False

    ' Our ASP control items
    Dim m_outerTable As New HtmlTable

    ''' <summary>
    ''' These are working cursors that Init reuses for each section, creating a new row and
    ''' cell, attaching them and then filling the cell.
    ''' </summary>
    Dim m_currentRow As HtmlTableRow = Nothing
    Dim m_currentCell As HtmlTableCell = Nothing
    Dim m_siteUrlLabel As Label = New Label
    Dim m_libraryNameLabel As Label = New Label
    Dim m_fileNameLabel As Label = New Label
    Dim m_fileExtensionLabel As Label = New Label
    Dim m_timeStampLabel As Label = New Label
    Dim m_timeStampWarningLabel As Label = New Label


    ''' <summary>
    ''' The input controls are created with the instance, so the UserData setter can write to
    ''' them whether it runs before or after Init has placed them in the table.
    ''' </summary>
    Dim m_siteUrlTextBox As TextBox = New TextBox()
    Dim m_libraryNameTextBox As TextBox = New TextBox()
    Dim m_fileNameTextBox As TextBox = New TextBox()
    Dim m_timeStampDropDownList As DropDownList = New DropDownList()

    ''' <summary>
    ''' Both values are only stored from the host through the write-only properties below.
    ''' </summary>
    Private m_isPrivilegedUser As Boolean = False
    Private m_reportServerInfo As IDeliveryReportServerInformation = Nothing

    ''' <summary>
    ''' This is the same display name as the delivery provider's LocalizedName.
    ''' </summary>
    ReadOnly Property LocalizedName() As String Implements ISubscriptionBaseUIUserControl.LocalizedName
        Get
            Return "SPS Library Delivery"
        End Get
    End Property

    Public Sub SetConfiguration(ByVal configuration As String) Implements ISubscriptionBaseUIUserControl.SetConfiguration
        ' The culture is captured before the Try so that the Finally block can restore it even
        ' when the body throws.
        Dim originalCulture As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Try

        Catch e As Exception
            ' throwing an exception after wrapping it will cause RS to fail with the message
            ' RsInvalidConfiguration instead of Unknown Error
            Throw New Exception(e.Message, Nothing)

        Finally
            Thread.CurrentThread.CurrentCulture = originalCulture
            ' Resetting culture back to the original one
            ' Subsequent processing of the request on RS server depends on correct culture

        End Try
    End Sub

    Public ReadOnly Property Description() As String Implements ISubscriptionBaseUIUserControl.Description
        Get
            Return "Send report to SPS library."
        End Get
    End Property

    Public WriteOnly Property IsPrivilegedUser() As Boolean Implements Microsoft.ReportingServices.Interfaces.ISubscriptionBaseUIUserControl.IsPrivilegedUser
        Set(ByVal Value As Boolean)
            m_isPrivilegedUser = Value
        End Set
    End Property
    Public WriteOnly Property ReportServerInformation() As Microsoft.ReportingServices.Interfaces.IDeliveryReportServerInformation Implements Microsoft.ReportingServices.Interfaces.ISubscriptionBaseUIUserControl.ReportServerInformation
        Set(ByVal Value As Microsoft.ReportingServices.Interfaces.IDeliveryReportServerInformation)
            m_reportServerInfo = Value
        End Set

    End Property


    ''' <summary>
    ''' This property is the bridge between the page controls and the stored subscription, and
    ''' it goes through SubscriptionData so that the key names and time stamp format match what
    ''' the delivery side reads.
    ''' </summary>
    Property UserData() As Setting() Implements ISubscriptionBaseUIUserControl.UserData
        Get
            Dim data As New SubscriptionData

            data.siteUrl = m_siteUrlTextBox.Text
            data.libraryName = m_libraryNameTextBox.Text
            data.fileName = m_fileNameTextBox.Text
            ' Item values are exactly the enum names bound in Init, so this case-sensitive
            ' parse matches them; the parsed Object is assigned to the enum field.
            data.timeStamp = [Enum].Parse(GetType(SubscriptionData.TimeStampType), m_timeStampDropDownList.SelectedValue)

            Return data.ToSettingArray
        End Get
        Set(ByVal Value As Setting())
            m_hasUserData = True
            Dim data As New SubscriptionData

            ' Keys missing from Value fall back to SubscriptionData defaults, so the boxes are
            ' cleared rather than keeping older text.
            data.FromSettings(Value)
            m_siteUrl = data.siteUrl
            m_libraryName = data.libraryName
            m_fileName = data.fileName
            m_timeStamp = data.timeStamp

            m_siteUrlTextBox.Text = data.siteUrl
            m_libraryNameTextBox.Text = data.libraryName
            m_fileNameTextBox.Text = data.fileName
            ' The selection is cleared first because a DropDownList with more than one
            ' selected item throws when it renders.
            m_timeStampDropDownList.ClearSelection()
            ' If this runs before Init has bound the list, Items is empty, FindByValue returns
            ' Nothing and no item is selected here.
            Dim item As ListItem = m_timeStampDropDownList.Items.FindByValue(data.timeStamp.ToString)
            If Not item Is Nothing Then
                item.Selected = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The required-field and URL checks are in the provider's ValidateUserData; this control
    ''' accepts whatever it holds.
    ''' </summary>
    Public Function Validate() As Boolean Implements ISubscriptionBaseUIUserControl.Validate

        ' if we've gotten here it passed validation
        Return True
    End Function

    ''' <summary>
    ''' Each prompt produces one row: a non-wrapping 10% label cell followed by a 25% input
    ''' cell. A final row spanning both columns carries the versioning warning.
    ''' </summary>
    Private Sub SPSLibraryDeliveryUIProvider_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '==============================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        '
        ' <TABLE CLASS="msrs-normal" border="0">
        '  <TR></TR>
        ' </TABLE> 
        '
        ' where the top-level table is styled using msrs-normal class attribute, which points to a 
        ' predefined set of css styles:
        ' 
        '.msrs-normal {font color="black" face="Verdana" size="1"}
        '==============================================================================================
        ' The following code generates the Site Url prompt
        '==============================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TR>
        '   <TD nowrap VALIGN="Top" style="width:10%">SiteUrl prompt string</TD>
        ' </TR>  
        '==============================================================================================

        m_currentRow = New HtmlTableRow
        m_outerTable.Rows.Add(m_currentRow)

        m_currentCell = New HtmlTableCell
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "10%"

        ' Label.Text is emitted without encoding, so the prompt constant is encoded before it
        ' is assigned.
        m_siteUrlLabel.Text = HttpUtility.HtmlEncode(SITEURLLABEL)
        m_currentCell.Controls.Add(m_siteUrlLabel)

        '================================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TD nowrap VALIGN="Middle" style="Width:25%">... textbox object....</TD>
        '================================================================================================

        m_currentCell = New HtmlTableCell()
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "25%"
        ' This prefills from the copy the UserData setter made; if the setter runs later, it
        ' writes the text box directly.
        m_siteUrlTextBox.Text = m_siteUrl
        ' The ID is assigned before the box joins the control tree, so the posted value binds
        ' to SITEURLCONTROLID.
        m_siteUrlTextBox.ID = SITEURLCONTROLID
        m_siteUrlTextBox.Style.Add("font-family", "Verdana, Sans-Serif")
        m_siteUrlTextBox.Style.Add("font-size", "x-small")
        ' Only the site URL box gets a fixed 300-pixel width, because URLs are the longest
        ' input.
        m_siteUrlTextBox.Width = New System.Web.UI.WebControls.Unit(300)
        m_currentCell.Controls.Add(m_siteUrlTextBox)

        '==============================================================================================
        ' The following code generates the libraryName control
        '==============================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TR>
        '   <TD nowrap VALIGN="Top" style="width:10%">LibraryName prompt string</TD>
        ' </TR>
        '==============================================================================================

        m_currentRow = New HtmlTableRow()
        m_outerTable.Rows.Add(m_currentRow)

        m_currentCell = New HtmlTableCell()
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "10%"
        m_libraryNameLabel.Text = HttpUtility.HtmlEncode(LIBRARYNAMELABEL)
        m_currentCell.Controls.Add(m_libraryNameLabel)

        '================================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TD nowrap VALIGN="Middle" style="Width:25%">... textbox object....</TD>
        '================================================================================================
        m_currentCell = New HtmlTableCell()
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "25%"
        m_libraryNameTextBox.Text = m_libraryName
        m_libraryNameTextBox.ID = LIBRARYNAMECONTROLID
        m_libraryNameTextBox.Style.Add("font-family", "Verdana, Sans-Serif")
        m_libraryNameTextBox.Style.Add("font-size", "x-small")
        m_currentCell.Controls.Add(m_libraryNameTextBox)

        '==============================================================================================
        ' The following code generates the FileName control
        '==============================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TR>
        '   <TD nowrap VALIGN="Top" style="width:10%">FileName prompt string</TD>
        ' </TR>
        '==============================================================================================
        m_currentRow = New HtmlTableRow()
        m_outerTable.Rows.Add(m_currentRow)
        m_currentCell = New HtmlTableCell
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "10%"
        m_fileNameLabel.Text = HttpUtility.HtmlEncode(FILENAMELABEL)
        m_currentCell.Controls.Add(m_fileNameLabel)

        '================================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TD nowrap VALIGN="Middle" style="Width:25%">... textbox object.....pdf</TD>
        ' </TR>
        '================================================================================================

        m_currentCell = New HtmlTableCell()
        m_currentCell.NoWrap = True
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.Width = "25%"
        m_fileNameTextBox.Text = m_fileName
        m_fileNameTextBox.ID = FILENAMECONTROLID
        m_fileNameTextBox.Style.Add("font-family", "Verdana, Sans-Serif")
        m_fileNameTextBox.Style.Add("font-size", "x-small")
        m_currentCell.Controls.Add(m_fileNameTextBox)

        ' The suffix sits in the same cell as the file name box, so a user who types "Sales"
        ' sees that "Sales.pdf" is what gets uploaded.
        m_fileExtensionLabel.Text = SubscriptionData.FILEEXTENSION
        m_currentCell.Controls.Add(m_fileExtensionLabel)

        'generates the timestamp control
        '==============================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TR>
        '   <TD nowrap VALIGN="Top" style="width:10%">TimeStamp prompt string</TD>
        ' </TR>
        '==============================================================================================
        m_currentRow = New HtmlTableRow

        m_outerTable.Rows.Add(m_currentRow)

        m_currentCell = New HtmlTableCell

        m_currentCell.NoWrap = True

        m_currentRow.Cells.Add(m_currentCell)

        m_currentCell.Width = "10%"

        m_timeStampLabel.Text = HttpUtility.HtmlEncode(TIMESTAMPLABEL)

        m_currentCell.Controls.Add(m_timeStampLabel)

        '================================================================================================
        ' OUTPUT STREAM AT DESIGN TIME:  
        ' <TD nowrap VALIGN="Middle" style="Width:25%">... DropDownList object, fill in choices ....</TD>
        '================================================================================================

        m_currentCell = New HtmlTableCell

        m_currentCell.NoWrap = True

        m_currentRow.Cells.Add(m_currentCell)

        m_currentCell.Width = "25%"

        ' Binding to Enum.GetNames makes each item's text and value the member name, for
        ' example "None", "DateOnly" and "DateAndTime", which is what the UserData getter
        ' parses.
        m_timeStampDropDownList.DataSource = [Enum].GetNames(GetType(SubscriptionData.TimeStampType))
        m_timeStampDropDownList.DataBind()
        ' Without a stored value, m_timeStamp is None, so "None" ends up selected.
        m_timeStampDropDownList.ClearSelection()
        Dim item As ListItem = m_timeStampDropDownList.Items.FindByValue(m_timeStamp.ToString)
        If Not item Is Nothing Then
            item.Selected = True
        End If
        m_timeStampDropDownList.ID = TIMESTAMPCONTROLID
        m_timeStampDropDownList.Style.Add("font-family", "Verdana, Sans-Serif")
        m_timeStampDropDownList.Style.Add("font-size", "x-small")
        m_currentCell.Controls.Add(m_timeStampDropDownList)

        m_currentRow = New HtmlTableRow
        m_outerTable.Rows.Add(m_currentRow)
        m_currentCell = New HtmlTableCell
        ' Wrapping is allowed in this cell because the warning text is long, and ColSpan lets
        ' it run under both the label and input columns.
        m_currentCell.NoWrap = False
        m_currentRow.Cells.Add(m_currentCell)
        m_currentCell.ColSpan = 2
        m_timeStampWarningLabel.Text = TIMESTAMPWARNINGLABEL
        m_currentCell.Controls.Add(m_timeStampWarningLabel)

        ' Set the class atribute of the table to msrs-normal so that
        ' the DataTable will inherit the default style 
        m_outerTable.Attributes.Add("class", "msrs-normal")

        ' We add our top-level table to the control's children collection.
        ' ASP will take care of the rendering this table.

        ' Set cellspacing and cellpadding to 0
        m_outerTable.CellPadding = 0
        ' Zero padding and spacing keep the table flush with the surrounding page layout.
        m_outerTable.CellSpacing = 0

        ' Take up as much horizontal screen real estate as possible
        m_outerTable.Width = "100%"

        ' Add the top-level table as the child of the control
        Me.Controls.Add(m_outerTable)

    End Sub

    Private Sub SPSLibraryDeliveryUIProvider_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Page.IsPostBack Then

        End If
    End Sub

    Private Sub SPSLibraryDeliveryUIProvider_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    End Sub

    ' Helper function for generating error message
    Protected Function ErrorMessage(ByVal errorStr As String, ByVal noWrap As Boolean) As System.Web.UI.Control
        ' The result is a one-row table with an error image cell and an encoded message cell,
        ' both using the msrs-validationerror class; the image path is built from the
        ' application root plus "/images/".
        Const errorImageName As String = "line_err1.gif"
        Dim imgUrl As String = Page.Request.ApplicationPath() & "/images/" & errorImageName
        'Include the error image beside the error message
        Dim errorImageControl As New HtmlImage
        errorImageControl.Src = imgUrl
        errorImageControl.Alt = "Value specified contains an error."
        Dim errScope As New HtmlTable
        errScope.Rows.Add(New HtmlTableRow)
        Dim cell As New HtmlTableCell
        cell.VAlign = "middle"
        cell.Attributes.Add("class", "msrs-validationerror")
        cell.Controls.Add(errorImageControl)
        errScope.Rows(0).Cells.Add(cell)

        cell = New HtmlTableCell
        cell.NoWrap = noWrap
        cell.VAlign = "middle"
        cell.Attributes.Add("class", "msrs-validationerror")

        ' LiteralControl writes its text as is, so the message is HTML-encoded before it is
        ' wrapped.
        cell.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(errorStr)))
        errScope.Rows(0).Cells.Add(cell)
        Return errScope

    End Function

End Class


''' <summary>
''' The report server calls ExtensionSettings to learn the keys, ValidateUserData when a
''' subscription is saved, and Deliver each time the subscription fires; Deliver hands the
''' parsed SubscriptionData to SaveReport, which renders and uploads the report.
''' </summary>
Public Class SPSLibraryDeliveryProvider
    Implements IDeliveryExtension
    Implements IExtension


    ''' <summary>
    ''' The settings definition is built on first read of ExtensionSettings and then cached on
    ''' this instance.
    ''' </summary>
    Private m_settings() As Setting = Nothing
    Private m_isPrivilegedUser As Boolean = False
    Private m_reportServerInfo As IDeliveryReportServerInformation = Nothing
    ''' <summary>
    ''' The scheme, host and port of each site in the extension's configuration; only these
    ''' sites receive reports and, with them, the report server's credentials.
    ''' </summary>
    Private m_siteUrls As New ArrayList

    'This is the path to the webservice
    Friend Const WEBSERVICEREF As String = "/_vti_bin/DocumentUtil.asmx"

    'regex for checking url
    Dim m_urlRegex As New System.Text.RegularExpressions.Regex("http(s)?://([\w-]+\.)+[\w-]+(/[\w- ./?%&=]*)?", System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' The method returns False when SaveReport completes and True when an exception was
    ''' caught. In both cases the status text is saved by the Finally block.
    ''' </summary>
    Public Function Deliver(ByVal notification As Notification) As Boolean Implements IDeliveryExtension.Deliver
        Dim myData As SubscriptionData
        Dim hasError As Boolean = False
        ' This status is overwritten by the success or error text before anything is saved,
        ' because Save runs only in Finally.
        notification.Status = "Processing..."
        Try
            ' Keys missing from the stored user data keep the SubscriptionData defaults, for
            ' example a time stamp of None.
            myData = New SubscriptionData
            ' Interpret UserData.  If the extension requires
            ' report parameters to be valid, do it at validate time including
            ' taking into account all validating expressions.  Checking at Deliver()
            ' time is too late and will not enable the user to fix any incorrect report
            ' parameters.
            myData.FromSettings(notification.UserData)
            'Deliver the report
            SaveReport(notification, myData)

            notification.Status = "Report delivered"
            ' Returning from inside Try still runs Finally, so the notification is saved
            ' before the caller receives the result.
            Return hasError

        Catch ex As Exception
            ' The exception is not rethrown, so its message in the status and the True return
            ' value are all the host receives.
            notification.Status = "Error: " + ex.Message
            hasError = True

        Finally
            ' Always save your changes
            notification.Save()
        End Try

        Return hasError
    End Function


#Region "IExtension implementation"

    ''' <summary>
    ''' Returns the definition for the settings your Delivery Provider requires.  This enables
    ''' RS to persist these parameters into the RS catalog database.
    ''' </summary>
    ReadOnly Property ExtensionSettings() As Setting() Implements IExtension.ExtensionSettings
        Get
            ' The four slots are built only once; later calls return the same array.
            If m_settings Is Nothing Then
                ' The only thing that we need to implement from the point of view
                ' of a delivery extension is the ExtensionSettings property.  This 
                ' property returns the parameters to the client that are to be stored
                ' by the client.  

                ' All parameters that are marked as required will be validated by
                ' the client to make sure that they are non-empty.

                ' Please note that all parameters will be passed back as strings.

                m_settings = New Setting(3) {}

                ' Your Site Url
                m_settings(0) = New Setting
                ' New Setting(3) sets an upper bound of 3, so slots 0 to 3 hold the four keys
                ' in the same order that ToSettingArray writes them.
                m_settings(0).Name = SubscriptionData.SITEURLSETTING
                m_settings(0).ReadOnly = False
                m_settings(0).Required = True

                ' Your DocumentLibrary
                m_settings(1) = New Setting
                m_settings(1).Name = SubscriptionData.LIBRARYNAMESETTING
                m_settings(1).ReadOnly = False
                m_settings(1).Required = True

                ' Your FileName
                m_settings(2) = New Setting
                m_settings(2).Name = SubscriptionData.FILENAMESETTING
                m_settings(2).ReadOnly = False
                m_settings(2).Required = True

                ' Your Timestamp
                m_settings(3) = New Setting
                m_settings(3).Name = SubscriptionData.TIMESTAMPSETTING
                m_settings(3).ReadOnly = False
                ' All four keys are marked required and none is read-only, so an ordinary user
                ' can edit every value.
                m_settings(3).Required = True

            End If

            Return m_settings
        End Get
    End Property
#End Region

#Region " IDeliveryExtension implementation "


    ''' <summary>
    ''' Flag specifiying to the caller if the current user is part of the Administrator
    ''' group.  Setting this property to true will cause the UI to display settings
    ''' that can only be set by an administrative user.  You can use this setting to
    ''' add ReadOnly parameters.
    ''' </summary>
    WriteOnly Property IsPrivilegedUser() As Boolean Implements IDeliveryExtension.IsPrivilegedUser
        Set(ByVal Value As Boolean)
            m_isPrivilegedUser = Value
        End Set
    End Property

    WriteOnly Property ReportServerInformation() As IDeliveryReportServerInformation Implements IDeliveryExtension.ReportServerInformation
        Set(ByVal Value As IDeliveryReportServerInformation)
            m_reportServerInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' Each failing setting gets its Error text set in place, and the same array is returned,
    ''' including the trimmed site URL.
    ''' </summary>
    Public Function ValidateUserData(ByVal settings() As Setting) As Setting() Implements IDeliveryExtension.ValidateUserData
        ' Do NOT model usage of the UI controls as in this WSS Delivery Provider
        Dim setting As Setting
        For Each setting In settings
            ' Settings whose Field is filled in are skipped and pass back unchanged. Or
            ' evaluates both sides, and VB's = treats Nothing as an empty string.
            If setting.Field = Nothing Or setting.Field = String.Empty Then
                Select Case setting.Name
                    Case SubscriptionData.SITEURLSETTING
                        If setting.Value Is Nothing Or setting.Value = String.Empty Then
                            setting.Error = "Site URL is required."
                        End If
                        ' A later check overwrites Error, so only the message from the last
                        ' failing check for this setting survives. The URL checks run even when
                        ' the required check has already failed, unless there is no value.
                        If setting.Value IsNot Nothing AndAlso Not IsValidUrl(setting.Value) Then
                            setting.Error = String.Format("Site Url {0} is not well formed", setting.Value)
                        ElseIf setting.Value IsNot Nothing AndAlso Not IsConfiguredSite(setting.Value) Then
                            setting.Error = String.Format("Site Url {0} is not a configured site", setting.Value)
                        End If
                        ' TrimEnd removes every trailing slash, so "…/team//" becomes
                        ' "…/team", and appending WEBSERVICEREF, which starts with "/", leaves
                        ' exactly one slash in the service URL.
                        If setting.Value IsNot Nothing AndAlso setting.Value.EndsWith("/") Then
                            setting.Value = setting.Value.TrimEnd("/"c)
                        End If
                    Case SubscriptionData.LIBRARYNAMESETTING
                        If setting.Value Is Nothing Or setting.Value = String.Empty Then
                            setting.Error = "Document Library name is required"
                        End If

                    Case SubscriptionData.FILENAMESETTING
                        If setting.Value Is Nothing Or setting.Value = String.Empty Then
                            setting.Error = "File name is required"
                        End If
                    ' The time stamp needs no check here; its name is parsed only at delivery
                    ' in FromSettings, where an unknown name throws.
                    Case SubscriptionData.TIMESTAMPSETTING
                    ' Any key not listed above is rejected, so a new setting needs its own
                    ' Case here as well as in ExtensionSettings.
                    Case Else
                        setting.Error = String.Format("Unknown setting {0}", setting.Name)
                End Select
            End If
        Next

        Return settings
    End Function

    Public ReadOnly Property LocalizedName() As String Implements IDeliveryExtension.LocalizedName
        Get
            Return "SPS Library Delivery"
        End Get
    End Property

    ''' <summary>
    ''' The configuration names each site that may receive reports in a SiteUrl element, for
    ''' example &lt;SiteUrl&gt;http://team.contoso.com&lt;/SiteUrl&gt;.
    ''' </summary>
    Public Sub SetConfiguration(ByVal configuration As String) Implements IDeliveryExtension.SetConfiguration
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml("<Configuration>" & configuration & "</Configuration>")
        For Each site As System.Xml.XmlNode In doc.SelectNodes("Configuration/SiteUrl")
            m_siteUrls.Add(New Uri(site.InnerText.Trim()).GetLeftPart(UriPartial.Authority))
        Next
    End Sub

#End Region

#Region "Helper Function"

    'Save Report to Sharepoint document library
    Private Sub SaveReport(ByVal notificationObj As Notification, ByVal data As SubscriptionData)
        ' Render a report in PDF
        Dim render() As RenderedOutputFile
        ' The report is rendered in PDF format with an empty device-info element, and only the
        ' first output file of the returned array is uploaded.
        render = notificationObj.Report.Render("PDF", "<DeviceInfo/>")

        'only send a valid report
        If render(0).Data.Length > 0 Then
            ' The credentials below go with the upload, so it goes to a configured site alone.
            If Not IsConfiguredSite(data.siteUrl) Then
                Throw New ArgumentException(String.Format("Site Url {0} is not a configured site", data.siteUrl))
            End If
            ' A new proxy is created for each delivery, and its endpoint is the stored site
            ' URL plus the service path, for example ".../team" +
            ' "/_vti_bin/DocumentUtil.asmx".
            Dim webService As DocumentUtilService.DocumentUtilWse = New DocumentUtilService.DocumentUtilWse()
            webService.Url = data.siteUrl + WEBSERVICEREF

            Dim vsUrl As String = CreateVSUrl(data.siteUrl)

            ' Fixes warning SOAP 1010, can be removed when tool bug is solved
            Dim endpointRef As New Microsoft.Web.Services2.Addressing.EndpointReference(New Uri(vsUrl + WEBSERVICEREF))
            webService.RequestSoapContext.Addressing.Destination = endpointRef

            ' NOTE: Since the .Credentials need to be enabled for NTLM or Kerberos based
            '       authentication - a Proxy user must be used to save the report. We
            '       will be saving it as a SYSTEM user.
            webService.Credentials = System.Net.CredentialCache.DefaultCredentials

            ' Only FileName and Folder are filled in; Version and the extension members of
            ' DocInfo are left unset.
            Dim doc As New DocumentUtilService.DocInfo()

            doc.FileName = GenerateFileName(data)

            ' The library name is passed exactly as the subscriber typed it.
            doc.Folder = data.libraryName

            ' The rendered PDF stream goes out as a DIME attachment rather than in the SOAP
            ' body, and it must be added to RequestSoapContext before UploadDocument, because
            ' that context travels with the next call.
            Dim attachment As New DimeAttachment("application/pdf", TypeFormat.MediaType, render(0).Data)

            webService.RequestSoapContext.Attachments.Add(attachment)

            ' A SOAP fault or transport failure throws here and reaches Deliver's Catch, which
            ' turns it into an error status.
            webService.UploadDocument(doc)
        End If

    End Sub

    'Verify that the user has a valid Url
    Public Function IsValidUrl(ByVal value As String) As Boolean

        ' The pattern has no ^ or $ anchors, so Match succeeds when a matching http or https
        ' URL occurs anywhere inside the value.
        Return m_urlRegex.Match(value).Success

    End Function

    'Verify that the site is one of the configured sites
    Private Function IsConfiguredSite(ByVal siteUrl As String) As Boolean
        Dim site As Uri = Nothing
        Return Uri.TryCreate(siteUrl, UriKind.Absolute, site) AndAlso m_siteUrls.Contains(site.GetLeftPart(UriPartial.Authority))
    End Function

    'Create the base URL (scheme, host and port) used as the addressing destination of the web service
    Private Function CreateVSUrl(ByVal siteUrl As String) As String

        ' The Uri constructor throws on a value that is not an absolute URI; Deliver catches
        ' that, like any other failure.
        Dim targetSiteURI As New Uri(siteUrl)

        Dim vsUrl As String

        ' Only http and https are accepted; any other scheme raises ArgumentException, which
        ' Deliver reports in the status.
        Select Case targetSiteURI.Scheme
            Case "http"
                vsUrl = "http://"
            Case "https"
                vsUrl = "https://"
            Case Else
                Throw New ArgumentException("Site Url needs to start with http or https")
        End Select

        vsUrl += targetSiteURI.Host

        If Not targetSiteURI.IsDefaultPort Then
            vsUrl += ":" & targetSiteURI.Port
        End If

        Return vsUrl

    End Function

    'Generate the Name of the file that will be produced
    Private Function GenerateFileName(ByVal data As SubscriptionData) As String

        ' The result is the typed name, then an optional space and server-local time stamp,
        ' then ".pdf": "Sales" becomes "Sales MM-dd-yyyy.pdf" for DateOnly or "Sales
        ' MM-dd-yyyy HHmmss.pdf" (24-hour clock) for DateAndTime.
        Dim fileName As String = data.fileName
        Select Case data.timeStamp
            Case SubscriptionData.TimeStampType.DateOnly
                fileName += String.Format(" {0}", Date.Now.ToString("MM-dd-yyyy"))
            Case SubscriptionData.TimeStampType.DateAndTime
                fileName += String.Format(" {0}", Date.Now.ToString("MM-dd-yyyy HHmmss"))
            ' None adds nothing, so every delivery reuses one file name, which is what the
            ' warning label on the page refers to.
            Case Else

        End Select
        fileName += SubscriptionData.FILEEXTENSION
        Return fileName

    End Function

#End Region
End Class
