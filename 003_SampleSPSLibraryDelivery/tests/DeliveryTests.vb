' Runs SPSLibraryDeliveryProvider end to end against the host. The tests cover the setting names
' it declares, how ValidateUserData reports each bad setting and normalizes the site URL, and how
' Deliver stores the report in the DocumentUtil site's library, with success or an error reported
' through the notification's SavedStatus. The last test drives the example subscription page over
' HTTP the way a browser would, posting its form back together with the page's hidden fields.
' Deliveries share one library folder on disk, so a Sales.pdf left by one test is visible to
' another.
Imports System.Net
Imports System.Text.RegularExpressions
Imports Microsoft.ReportingServices.Interfaces
Imports Sample.SPSLibraryDelivery
Imports Xunit

' Deliveries and the example page go to the host that test.sh starts (host.sh).
Public Class DeliveryTests
    ''' <summary>
    ''' The folder where deliveries to the host site's Shared Documents library are written.
    ''' </summary>
    Shared ReadOnly Library As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../002_SampleSPSDocumentUtil/site/Shared Documents")

    ''' <summary>
    ''' Builds the four settings in the order that ExtensionSettings declares them, so the index of
    ''' a validated setting tells which one it is (index 0 is SiteUrl).
    ''' </summary>
    Private Shared Function Settings(ByVal siteUrl As String, ByVal library As String, ByVal fileName As String, ByVal timeStamp As String) As Setting()
        Return {New Setting With {.Name = "SiteUrl", .Value = siteUrl}, New Setting With {.Name = "LibraryName", .Value = library},
                New Setting With {.Name = "FileName", .Value = fileName}, New Setting With {.Name = "TimeStamp", .Value = timeStamp}}
    End Function

    ' The extension's configuration that names the host's site.
    Const HostConfiguration As String = "<SiteUrl>http://127.0.0.1:8081</SiteUrl>"

    ' The extension as the report server configures it: the host's site, or the sites given.
    Private Shared Function Provider(Optional ByVal configuration As String = HostConfiguration) As SPSLibraryDeliveryProvider
        ' Assigning to the function name sets the return value. SetConfiguration runs first
        ' because the configured sites decide which site URLs validate, as the "not a configured
        ' site" checks show.
        Provider = New SPSLibraryDeliveryProvider()
        Provider.SetConfiguration(configuration)
    End Function

    ''' <summary>
    ''' Writes the bytes to a new temporary file because Report is built from a path, and hands the
    ''' notification back so callers can read SavedStatus. The Boolean is Deliver's own result,
    ''' which these tests expect to be True on failure and False on success.
    ''' </summary>
    Private Shared Function Deliver(ByVal library As String, ByVal timeStamp As String, ByVal report As Byte(), ByRef notification As Notification, Optional ByVal configuration As String = HostConfiguration) As Boolean
        Dim reportFile As String = Path.GetTempFileName()
        File.WriteAllBytes(reportFile, report)
        notification = New Notification With {.UserData = Settings("http://127.0.0.1:8081", library, "Sales", timeStamp), .Report = New Report(reportFile)}
        Return Provider(configuration).Deliver(notification)
    End Function

    <Fact>
    Public Sub ExtensionSettingsGivesTheFourKeys()
        Dim names = New SPSLibraryDeliveryProvider().ExtensionSettings.Select(Function(s) s.Name)
        Assert.Equal({"SiteUrl", "LibraryName", "FileName", "TimeStamp"}, names)
    End Sub

    <Fact>
    Public Sub ValidationFlagsEachBadSettingAndTrimsAGoodUrl()
        Dim bad As Setting() = Provider().ValidateUserData(Settings("not a url", "", "", "None").Concat({New Setting With {.Name = "Color", .Value = "red"}}).ToArray())
        ' Each of the five settings gets its own error in input order: TimeStamp None is valid
        ' (Nothing), and a name outside the four is reported rather than ignored.
        Assert.Equal({"Site Url not a url is not well formed", "Document Library name is required", "File name is required", Nothing, "Unknown setting Color"}, bad.Select(Function(s) s.Error))
        Assert.Equal("Site Url http://127.0.0.2:8081 is not a configured site", Provider().ValidateUserData(Settings("http://127.0.0.2:8081", "Shared Documents", "Sales", "None"))(0).Error)
        Dim good As Setting() = Provider().ValidateUserData(Settings("http://127.0.0.1:8081/team//", "Shared Documents", "Sales", "DateOnly"))
        Assert.All(good, Sub(s) Assert.Null(s.Error))
        Assert.Equal("http://127.0.0.1:8081/team", good(0).Value)
    End Sub

    <Fact>
    Public Sub DeliverUploadsTheReportUnderItsTimeStampedName()
        Dim report As Byte() = Guid.NewGuid().ToByteArray()
        Dim notification As Notification = Nothing
        Assert.False(Deliver("Shared Documents", "DateOnly", report, notification))
        Assert.Equal("Report delivered", notification.SavedStatus)
        ' With DateOnly, a space and the local date as MM-dd-yyyy follow the FileName, so Sales
        ' becomes "Sales <today as MM-dd-yyyy>.pdf".
        Assert.Equal(report, File.ReadAllBytes(Path.Combine(Library, "Sales " & Date.Now.ToString("MM-dd-yyyy") & ".pdf")))
        ' With None, the report is stored under the bare FileName plus .pdf.
        Assert.False(Deliver("Shared Documents", "None", report, notification))
        Assert.Equal(report, File.ReadAllBytes(Path.Combine(Library, "Sales.pdf")))
    End Sub

    <Fact>
    Public Sub DeliverToAMissingLibraryOrAnUnconfiguredSiteSavesTheErrorAndStoresNothing()
        Dim notification As Notification = Nothing
        ' A library that the site lacks makes Deliver return True and save "Error: " plus the
        ' message instead of throwing.
        Assert.True(Deliver("Missing Library", "None", {1}, notification))
        Assert.StartsWith("Error: ", notification.SavedStatus)
        ' Sales.pdf may have been left by another test; without this delete, the last File.Exists
        ' check could not show that nothing was stored.
        File.Delete(Path.Combine(Library, "Sales.pdf"))
        Assert.True(Deliver("Shared Documents", "None", {1}, notification, "<SiteUrl>http://reports.example.com</SiteUrl>"))
        Assert.Equal("Error: Site Url http://127.0.0.1:8081 is not a configured site", notification.SavedStatus)
        Assert.False(File.Exists(Path.Combine(Library, "Sales.pdf")))
    End Sub

    <Fact>
    Public Sub ExamplePageKeepsTheSubscriptionWithItsTimeStamp()
        Const PageUrl As String = "http://127.0.0.1:8081/Reports/Default.aspx"
        Dim client As New WebClient()
        Dim page As String = client.DownloadString(PageUrl)
        Assert.Contains("Append TimeStamp to filename:", page)
        ' The keys are the field names rendered by the delivery UI; SaveButton=Save makes the
        ' postback run the page's SaveButton_Click.
        Dim form As New Specialized.NameValueCollection From {
            {"SITEURLTEXTBOX", "http://127.0.0.1:8081"}, {"LIBRARYNAMETEXTBOX", "Shared Documents"},
            {"FILENAMETEXTBOX", "Quarter"}, {"TIMESTAMPDROPDOWNLIST", "DateOnly"}, {"SaveButton", "Save"}}
        ' Copies the ASP.NET hidden fields (names beginning with two underscores, such as the view
        ' state) so the post counts as a postback of this page; the pattern relies on the
        ' attribute order name, id, value.
        For Each field As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(field.Groups(1).Value, field.Groups(2).Value)
        Next
        Assert.Contains("Subscription saved.", Text.Encoding.UTF8.GetString(client.UploadValues(PageUrl, form)))
        ' A fresh GET shows the saved values because the page keeps the subscription in a shared
        ' field and hands it to the control in Page_Init.
        page = client.DownloadString(PageUrl)
        Assert.Contains("value=""Quarter"" name=""FILENAMETEXTBOX""", page)
        Assert.Contains("<option selected=""selected"" value=""DateOnly"">", page)
    End Sub
End Class
