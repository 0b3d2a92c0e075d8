' Runs the example Outlook host in a separate mono process for each case, the way a user would.
' RunHost prepares a scratch folder holding the user profile, an order and a contacts file, starts
' the host, and collects its printed menu states line by line. It runs an optional user action as
' soon as the host reports the click, and that action uses Xdotool to work any window the add-in
' opens. ReadLetter fetches and deletes the letter written under SOP/Completed in the test
' binaries' folder. The assertions cover menu gating by folder and selection, each button's
' letter, the contact picker, and the message shown for a mail without an attachment.
Imports Xunit

' Runs the example host as a user does, under the X display that test.sh starts (xvfb-run), and
' works its windows with xdotool.
Public Class SalesOrderPromptTests
    Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A format string with the customer as {0}, then an underscore and today's date as yyyyMMdd;
    ''' ReadLetter fills it in for each customer.
    ''' </summary>
    Shared ReadOnly Letter As String = Path.Combine(Folder, "SOP/Completed/{0}_" & Date.Today.ToString("yyyyMMdd"))

    ' Writes an order for the customer and the contacts (tab-separated lines), runs the host and
    ' does whatAUserDoes once the button is clicked; gives what the host printed. The mail lies in
    ' the Inbox folder named ordersFolder.
    Private Shared Function RunHost(ByVal customer As String, ByVal contacts As String(), ByVal button As String, Optional ByVal whatAUserDoes As Action = Nothing, Optional ByVal ordersFolder As String = "SalesOrderPrompt") As String
        ' A new GUID-named temp folder keeps each run's inputs apart; it also becomes the host's
        ' XDG_DATA_HOME below.
        Dim work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Directory.CreateDirectory(Path.Combine(work, "SOP"))
        File.Copy(Path.Combine(Folder, "SOP/CurrentUser.xml"), Path.Combine(work, "SOP/CurrentUser.xml"))
        ' Letters go to the test binaries' folder, not the scratch folder. Because ReadLetter
        ' deletes each one, the no-attachment test can expect this folder to be empty.
        Directory.CreateDirectory(Path.Combine(Folder, "SOP/Completed"))
        ' A Nothing customer passes "-", which makes the host add the mail without an attachment.
        ' Otherwise the template Order.xml is copied with its >Contoso< text replaced by the
        ' customer.
        Dim order As String = If(customer Is Nothing, "-", Path.Combine(work, "Order.xml"))
        If customer IsNot Nothing Then File.WriteAllText(order, File.ReadAllText(Path.Combine(Folder, "Order.xml")).Replace(">Contoso<", ">" & customer & "<"))
        File.WriteAllLines(Path.Combine(work, "Contacts.txt"), contacts)
        ' Every argument is quoted because paths, captions and folder names can contain spaces, as
        ' in Create Basic Letter.
        Dim start As New ProcessStartInfo("mono", String.Format("SalesOrderPromptHost.exe ""{0}"" ""{1}"" ""{2}"" ""{3}""", order, Path.Combine(work, "Contacts.txt"), button, ordersFolder)) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Mono's MONO_IOMAP=all lets paths resolve regardless of case and slash direction.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("XDG_DATA_HOME") = work
        Using host As Process = Process.Start(start)
            Dim output As New Text.StringBuilder()
            ' Output is read until the host closes it. The action runs on the "Clicking" line
            ' while the host goes into the click, so a dialog the add-in opens can be answered
            ' before the host goes on.
            Do
                Dim line As String = host.StandardOutput.ReadLine()
                If line Is Nothing Then Exit Do
                output.AppendLine(line)
                If line.StartsWith("Clicking") AndAlso whatAUserDoes IsNot Nothing Then whatAUserDoes()
            Loop
            ' The wait comes after the output has ended, so the redirected pipe is drained and
            ' cannot block the host.
            host.WaitForExit()
            Return output.ToString()
        End Using
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        ' Returns xdotool's trimmed output, such as the window id that search prints, for use in a
        ' later command.
        Using tool As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = tool.StandardOutput.ReadToEnd().Trim()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function ReadLetter(ByVal customer As String) As String
        Dim text As String = File.ReadAllText(String.Format(Letter, customer))
        File.Delete(String.Format(Letter, customer))
        Return text
    End Function

    <Fact>
    Public Sub BasicLetterGoesToTheOnlyContactFromTheAgent()
        ' The company search matches only Ann Smith's Contoso contact. "Seattle, WA 98052" checks
        ' the address line built from the city, state and postal code.
        RunHost("Contoso", {"Ann Smith" & vbTab & "Contoso" & vbTab & "Buyer" & vbTab & "1 Main Street" & vbTab & "Seattle" & vbTab & "WA" & vbTab & "98052",
                            "Jo Brown" & vbTab & "Fabrikam" & vbTab & "Owner" & vbTab & "5 Hill Street" & vbTab & "Portland" & vbTab & "OR" & vbTab & "97201"}, "Create Basic Letter")
        Dim text As String = ReadLetter("Contoso")
        Assert.Contains("Dear Ann Smith,", text)
        Assert.Contains("Seattle, WA 98052", text)
        Assert.Contains("We are pleased to propose", text)
        Assert.Contains("Product: Mountain bike", text)
        Assert.Contains("Nancy Davolio", text)
    End Sub

    <Fact>
    Public Sub MenuIsGatedByFolderAndSelectionAndTheButtonWritesItsLetter()
        ' The captions printed before selection show all three buttons disabled, so the Disabled
        ' suffix is reused for each step.
        Dim output As String = RunHost("Contoso", {"Ann Smith" & vbTab & "Contoso" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & ""}, "Create Premiere Letter")
        Const Disabled As String = "; Create Basic Letter False; Create Personal Letter False; Create Premiere Letter False"
        ' The popup turns on when the SalesOrderPrompt folder opens, and the buttons only once a
        ' mail in it is selected. After Shutdown the menu bar prints empty, so "Shut down:" is
        ' followed directly by the line end.
        Assert.Contains("Started: [SOP Add-in] False" & Disabled, output)
        Assert.Contains("Inbox opened: [SOP Add-in] False" & Disabled, output)
        Assert.Contains("SalesOrderPrompt opened: [SOP Add-in] True" & Disabled, output)
        Assert.Contains("Mail selected: [SOP Add-in] True; Create Basic Letter True; Create Personal Letter True; Create Premiere Letter True", output)
        Assert.Contains("Shut down:" & Environment.NewLine, output)
        Assert.Contains("As one of our premiere customers", ReadLetter("Contoso"))
        ' An Inbox folder of another name is not the SalesOrderPrompt folder.
        output = RunHost("Contoso", {"Ann Smith" & vbTab & "Contoso" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & ""}, "Create Basic Letter", ordersFolder:="Orders")
        ' With the mail in Orders nothing is enabled, so the host skips the click and no letter is
        ' written.
        Assert.Contains("Orders opened: [SOP Add-in] False" & Disabled, output)
        Assert.Contains("Mail selected: [SOP Add-in] False" & Disabled, output)
        Assert.Contains("Shut down:", output)
    End Sub

    <Fact>
    Public Sub PickerSendsTheLetterToTheDoubleClickedContactOfACompanyWithAnApostrophe()
        ' The stub matches the company case-insensitively after un-doubling apostrophes, so both
        ' contacts contain O'Brien's and the picker window opens.
        RunHost("O'Brien's", {"Ann Smith" & vbTab & "O'Brien's Bikes" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "",
                              "Rob Young" & vbTab & "o'brien's outlet" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & ""}, "Create Personal Letter",
                Sub()
                    ' --sync waits until a visible window named Contact Results exists, then
                    ' prints its id.
                    Dim window As String = Xdotool("search --sync --onlyvisible --name ""Contact Results""")
                    ' The second row of the list.
                    Xdotool("mousemove --window " & window & " 30 46 click --repeat 2 --delay 80 1")
                End Sub)
        Dim text As String = ReadLetter("O'Brien's")
        Assert.Contains("Dear Rob Young,", text)
        Assert.Contains("As we discussed", text)
    End Sub

    <Fact>
    Public Sub MailWithoutAttachmentShowsAMessageAndWritesNothing()
        ' With no attachment the add-in shows a message. The action waits for a visible window
        ' whose name is exactly OK and presses Return so the host can finish.
        Dim output As String = RunHost(Nothing, {}, "Create Basic Letter",
                Sub()
                    Xdotool("search --sync --onlyvisible --name ""^OK$""")
                    Xdotool("key Return")
                End Sub)
        Assert.Contains("Shut down:", output)
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "SOP/Completed")))
    End Sub
End Class
