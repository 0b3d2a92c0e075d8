' The example's Outlook and VSTO loader: builds a mail store, loads the add-in in its own
' AppDomain with SalesOrderPrompt.dll.config, starts it, plays a user's steps and shuts it down.
' Arguments: an order file ("-" for a mail without attachment), a contacts file (a contact a line:
' full name, company, job title, street, city, state, postal code, tab-separated), the caption
' of the button to click (default "Create Basic Letter") and the name of the Inbox folder that
' holds the mail (default "SalesOrderPrompt").
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Module Host
    ''' <summary>
    ''' Runs again in the add-in's AppDomain. Mono's settings provider reads the configuration file
    ''' of the domain's entry assembly rather than the domain's own, so this program is that entry
    ''' assembly and its configuration file is the add-in's too (AppConfig in the project).
    ''' </summary>
    Sub Main(ByVal args As String())
        If AppDomain.CurrentDomain.IsDefaultAppDomain() Then
            Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                .ConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SalesOrderPrompt.dll.config")}
            AppDomain.CreateDomain("SalesOrderPrompt", Nothing, setup).ExecuteAssembly(Reflection.Assembly.GetEntryAssembly().Location, args)
            Return
        End If

        Dim outlook As New Application()
        Dim inbox As MAPIFolder = outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Dim orders As MAPIFolder = inbox.Folders.Add(If(args.Length > 3, args(3), "SalesOrderPrompt"))
        Dim mail As New MailItem()
        If args(0) <> "-" Then mail.Attachments.Add(Path.GetFullPath(args(0)))
        orders.Items.Add(mail)
        For Each line As String In File.ReadAllLines(args(1))
            Dim f As String() = line.Split(ControlChars.Tab)
            outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts).Items.Add(New ContactItem With {
                .FullName = f(0), .CompanyName = f(1), .JobTitle = f(2), .BusinessAddressStreet = f(3),
                .BusinessAddressCity = f(4), .BusinessAddressState = f(5), .BusinessAddressPostalCode = f(6)})
        Next

        Dim addIn As Type = Reflection.Assembly.Load("SalesOrderPrompt").GetTypes().First(
            Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
        Dim startup As IStartup = Activator.CreateInstance(addIn, New Loader(outlook))
        startup.Initialize()
        startup.InitializeDataBindings()
        startup.FinishInitialization()
        Dim explorer As Explorer = outlook.ActiveExplorer()
        PrintMenu("Started", explorer)
        explorer.CurrentFolder = inbox
        PrintMenu("Inbox opened", explorer)
        explorer.CurrentFolder = orders
        PrintMenu(orders.Name & " opened", explorer)
        explorer.AddToSelection(mail)
        PrintMenu("Mail selected", explorer)

        Dim caption As String = If(args.Length > 2, args(2), "Create Basic Letter")
        Dim menu = explorer.CommandBars.ActiveMenuBar.Controls.OfType(Of CommandBarPopup).First(Function(c) c.Caption = "SOP Add-in")
        Dim button As CommandBarControl = menu.Controls.First(Function(c) c.Caption = caption)
        If menu.Enabled AndAlso button.Enabled Then
            Console.WriteLine("Clicking " & caption)
            button.Execute()
        End If
        startup.Shutdown()
        PrintMenu("Shut down", explorer)
    End Sub

    Private Sub PrintMenu(ByVal stepName As String, ByVal explorer As Explorer)
        Console.Write(stepName & ":")
        For Each menu As CommandBarPopup In explorer.CommandBars.ActiveMenuBar.Controls
            Console.Write(" [" & menu.Caption & "] " & menu.Enabled)
            For Each button As CommandBarControl In menu.Controls
                Console.Write("; " & button.Caption & " " & button.Enabled)
            Next
        Next
        Console.WriteLine()
    End Sub

    ''' <summary>What the VSTO loader gives the add-in: the Outlook application, no data cache.</summary>
    Private Class Loader
        Implements IRuntimeServiceProvider, IHostItemProvider
        Private ReadOnly _outlook As Application

        Public Sub New(ByVal outlook As Application)
            _outlook = outlook
        End Sub

        Public Function GetService(ByVal serviceType As Type) As Object Implements IRuntimeServiceProvider.GetService
            Return If(serviceType Is GetType(IHostItemProvider), Me, Nothing)
        End Function

        Public Function GetHostObject(ByVal primaryType As Type, ByVal primaryCookie As String) As Object Implements IHostItemProvider.GetHostObject
            Return _outlook
        End Function
    End Class
End Module
