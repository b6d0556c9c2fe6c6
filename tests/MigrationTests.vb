Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Xml.Linq
Imports CylaTia.Migration.Exchange
Imports CylaTia.Migration.Interface
Imports Microsoft.Exchange.WebServices.Data
Imports Xunit

''' <summary>The jobs, run the way the host runs them.</summary>
Public Class JobTests

    <Fact>
    Public Sub HostListsTheWizardWithItsSourceIconsAndCapturing()
        Dim wizard As New ExchangeMigrationWizard()
        Dim wizardType As Type = wizard.GetType()
        ' The host finds the wizard by its attributes. Both icon names must resolve to resources
        ' embedded in the wizard's assembly, and the source offers exactly one strategy.
        Assert.Equal("Exchange Web Services", CType(Attribute.GetCustomAttribute(wizardType, GetType(DisplayNameAttribute)), DisplayNameAttribute).DisplayName)
        Assert.Equal("Migrate from legacy mail system via Exchange Web Services.", CType(Attribute.GetCustomAttribute(wizardType, GetType(DescriptionAttribute)), DescriptionAttribute).Description)
        Dim icons As IconAttribute = CType(Attribute.GetCustomAttribute(wizardType, GetType(IconAttribute)), IconAttribute)
        Assert.NotNull(wizardType.Assembly.GetManifestResourceStream(icons.LargeIconName))
        Assert.NotNull(wizardType.Assembly.GetManifestResourceStream(icons.SmallIconName))
        Dim source As FailedAuthenticationsMigrationSource = CType(wizard.Source, FailedAuthenticationsMigrationSource)
        Assert.True(source.FailedAuthenticationCapturing)
        Assert.Equal(New Type() {GetType(ExchangeWSMigrationStrategy)}, source.AvailableMigrationStrategies)
    End Sub

    <Fact>
    Public Sub StrategyHasItsDefaultsNeedsAUrlUnlessAutodiscoverAndClones()
        Dim strategy As ExchangeWSMigrationStrategy = Harness.NewStrategy()
        Assert.Equal(ExchangeVersion.Exchange2010_SP2, strategy.Version)
        Assert.False(strategy.AutodiscoverUrl)
        Assert.False(strategy.AcceptSelfSignedCertificate)
        Assert.True(strategy.Executable AndAlso strategy.CanTestConfiguration)

        Dim message As String = Nothing
        ' Validate reports its reason through the ByRef message: with autodiscover off a URL is
        ' required, and with autodiscover on none is.
        Assert.False(strategy.Validate(message))
        Assert.Equal("You must enter the URL for connecting to the Exchange server.", message)
        strategy.AutodiscoverUrl = True
        Assert.True(strategy.Validate(Nothing))
        strategy.AutodiscoverUrl = False
        strategy.ServiceUrl = "https://mail.example.com/EWS/Exchange.asmx"
        Assert.True(strategy.Validate(Nothing))

        strategy.Version = ExchangeVersion.Exchange2013
        strategy.ServiceUsername = "migration"
        strategy.ServicePassword = "secret"
        strategy.AcceptSelfSignedCertificate = True
        ' Clone returns a separate instance that carries all six settings.
        Dim copy As ExchangeWSMigrationStrategy = CType(strategy.Clone(), ExchangeWSMigrationStrategy)
        Assert.NotSame(strategy, copy)
        Assert.Equal(New Object() {ExchangeVersion.Exchange2013, False, strategy.ServiceUrl, "migration", "secret", True},
                     New Object() {copy.Version, copy.AutodiscoverUrl, copy.ServiceUrl, copy.ServiceUsername, copy.ServicePassword, copy.AcceptSelfSignedCertificate})
    End Sub

    <Fact>
    Public Sub TestConfigurationPassesAReachableUrlAndA401AndFailsAMissingOne()
        Dim harness As New Harness()
        Dim strategy As ExchangeWSMigrationStrategy = Harness.NewStrategy()
        Dim message As String = Nothing

        ' A file URI to an existing document counts as reachable.
        strategy.ServiceUrl = harness.Url
        Assert.True(strategy.TestConfiguration(message))

        Dim port As Integer
        ' Binding to port 0 lets the system choose a free port; the port is released and then
        ' reused for HttpListener, which needs a concrete port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' Answers a single request with 401; a server that refuses the credentials still
            ' passes the test, because it is there.
            listener.BeginGetContext(Sub(result)
                                         Dim context As HttpListenerContext = listener.EndGetContext(result)
                                         context.Response.StatusCode = 401
                                         context.Response.Close()
                                     End Sub, Nothing)
            strategy.ServiceUrl = "http://127.0.0.1:" & port & "/EWS/Exchange.asmx"
            Assert.True(strategy.TestConfiguration(message))
        End Using

        ' A missing document fails, and the message names the path that was tried.
        strategy.ServiceUrl = New Uri(harness.DocumentPath & ".missing").AbsoluteUri
        Assert.False(strategy.TestConfiguration(message))
        Assert.Contains("exchange.xml.missing", message)
    End Sub

    <Fact>
    Public Sub MigratesTheMailFoldersAndMessagesAndSavesTheSyncState()
        Dim harness As New Harness()
        Dim log As String = harness.Migrate("alice", "alice-pw")

        ' The inbox holds two messages and its Projects subfolder one. The drafts folder's
        ' directory takes the encoded name shown, Contacts and Calendar are created, and Tasks is
        ' not.
        Assert.Equal(2, harness.Messages("Inbox").Length)
        Assert.Single(harness.Messages("Inbox/Projects"))
        Assert.All(harness.Messages("Inbox"), Sub(file) Assert.Matches("^[0-9A-F]{32}\.MAI$", Path.GetFileName(file)))
        Assert.True(Directory.Exists(harness.Folder("Entw&APw-rfe")))
        Assert.True(Directory.Exists(harness.Folder("Contacts")) AndAlso Directory.Exists(harness.Folder("Calendar")))
        Assert.False(Directory.Exists(harness.Folder("Tasks")))
        ' Only the read message gets the X-Read: 1 header; an unread one carries no X-Read line at
        ' all.
        Dim read As String() = harness.Messages("Inbox").Select(AddressOf File.ReadAllText).Where(Function(text) text.Contains("X-Read: 1")).ToArray()
        Assert.Single(read)
        Assert.Contains("Subject: Lunch", read(0))
        Assert.DoesNotContain("X-Read", File.ReadAllText(harness.Messages("Inbox/Projects")(0)))

        Assert.True(File.Exists(Path.Combine(harness.DataDirectory, "Migration", "EWS", "alice@main.xml")))
        Assert.Contains("Total Folders with changes to sync = 5", log)
        Assert.Contains("Completed folder sync.", log)
    End Sub

    <Fact>
    Public Sub MigratesAnotherMailboxThroughTheServiceAccountsImpersonation()
        Dim harness As New Harness()
        ' The service account's credentials are passed for another mailbox, and the log reports
        ' impersonation through that account.
        Dim log As String = harness.Migrate("bob", "not-used", "bob", "migration", "migration-pw")
        Assert.Contains("Impersonation using service account migration", log)
        Assert.Single(harness.Messages("Inbox", "bob"))

        ' Once the service account may no longer impersonate, the folder's item sync ends the run with the server's error.
        harness.Document.Descendants("Account").Single(Function(a) CStr(a.Attribute("Username")) = "migration").SetAttributeValue("CanImpersonate", "false")
        harness.SaveDocument()
        ' The server's error is not caught inside the run, so it leaves Migrate as an exception.
        Assert.IsType(Of ServiceResponseException)(Record.Exception(Sub() harness.Migrate("bob", "not-used", "bob", "migration", "migration-pw")))
    End Sub

    <Fact>
    Public Sub AMessageKeepsItsEightBitBytesAndOneWithoutMimeIsNotWritten()
        Dim harness As New Harness()
        ' ISO-8859-1 is code page 28591, so the written file must hold one byte per character,
        ' with the non-ASCII letters not turned into UTF-8.
        Dim latin As New XElement("Message", New XAttribute("Id", "alice-m7"), New XAttribute("ItemClass", "IPM.Note"), New XAttribute("MimeCharset", "ISO-8859-1"),
                                  New XElement("Mime", "Subject: Greetings" & vbCrLf & vbCrLf & "Grüße" & vbCrLf))
        ' The second message has no Mime element. It is logged as a failed import and no file is
        ' written for it, which is why the drafts folder holds a single file.
        harness.Element("Folder", "alice-drafts").Add(latin, New XElement("Message", New XAttribute("Id", "alice-m8"), New XAttribute("ItemClass", "IPM.Note")))
        harness.SaveDocument()
        Dim log As String = harness.Migrate("alice", "alice-pw")

        Assert.Equal(Text.Encoding.GetEncoding(28591).GetBytes("Subject: Greetings" & vbCrLf & vbCrLf & "Grüße" & vbCrLf), File.ReadAllBytes(harness.Messages("Entw&APw-rfe").Single()))
        Assert.Contains("Failed to import item. Error: The message's MIME content could not be loaded.", log)
    End Sub

    <Fact>
    Public Sub AFolderIndexThatCannotBeWrittenLeavesTheFolderToTheNextRun()
        Dim harness As New Harness()
        Dim index As String = Path.Combine(harness.DataDirectory, "Migration", "EWS", "alice@main", "Inbox", "index.xml")
        ' A directory at the index file's path makes writing the index fail with an IOException
        ' that ends the run.
        Directory.CreateDirectory(index)
        Assert.IsType(Of IOException)(Record.Exception(Sub() harness.Migrate("alice", "alice-pw")))

        Directory.Delete(index)
        ' Once the directory is gone, the next run writes the inbox index with both messages, so
        ' the failed folder was synced again rather than left as done.
        harness.Migrate("alice", "alice-pw")
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(File.ReadAllText(index), "<CylaTiaId>").Count)
    End Sub

    <Fact>
    Public Sub SecondRunCarriesOverOnlyANewMessageAndARenamedFolder()
        Dim harness As New Harness()
        harness.Migrate("alice", "alice-pw")
        ' Records the first run's file names across all folders, so the files the second run adds
        ' can be found.
        Dim firstRunFiles As String() = Directory.GetFiles(harness.Folder(""), "*.MAI", SearchOption.AllDirectories)

        harness.Element("Folder", "alice-inbox").Add(NewMessage("alice-m4", "New"))
        harness.Element("Folder", "alice-projects").SetAttributeValue("DisplayName", "Archive")
        harness.SaveDocument()
        Dim log As String = harness.Migrate("alice", "alice-pw")

        ' A rename arrives as an update of the folder and no create is reported. The directory is
        ' moved rather than copied, and exactly one new message file appears.
        Assert.Contains("Change reported: Update alice-projects", log)
        Assert.DoesNotContain("Change reported: Create", log)
        Assert.False(Directory.Exists(harness.Folder("Inbox/Projects")))
        Assert.Single(harness.Messages("Inbox/Archive"))
        Dim added As String() = Directory.GetFiles(harness.Folder(""), "*.MAI", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName).Except(firstRunFiles.Select(AddressOf Path.GetFileName)).ToArray()
        Assert.Single(added)
        Assert.Contains("Subject: New", File.ReadAllText(Path.Combine(harness.Folder("Inbox"), added(0))))
        Assert.Equal(3, harness.Messages("Inbox").Length)
    End Sub

    Private Shared Function NewMessage(ByVal Id As String, ByVal Subject As String) As XElement
        Return New XElement("Message", New XAttribute("Id", Id), New XAttribute("ItemClass", "IPM.Note"),
                            New XElement("Mime", "Subject: " & Subject & vbCrLf & vbCrLf & "Body" & vbCrLf))
    End Function

    <Fact>
    Public Sub ARenamedFoldersSubfolderMovesWithItAndTakesTheNextMessage()
        Dim harness As New Harness()
        harness.Element("Folder", "alice-projects").Add(New XElement("Folder", New XAttribute("Id", "alice-2026"), New XAttribute("DisplayName", "2026"),
                                                                     New XAttribute("FolderClass", "IPF.Note"), NewMessage("alice-m5", "Q1")))
        harness.SaveDocument()
        harness.Migrate("alice", "alice-pw")

        ' The parent's rename and a new message in the subfolder arrive in the same run.
        harness.Element("Folder", "alice-projects").SetAttributeValue("DisplayName", "Archive")
        harness.Element("Folder", "alice-2026").Add(NewMessage("alice-m6", "Q2"))
        harness.SaveDocument()
        harness.Migrate("alice", "alice-pw")

        Assert.False(Directory.Exists(harness.Folder("Inbox/Projects")))
        Dim moved As String() = harness.Messages("Inbox/Archive/2026").Select(AddressOf File.ReadAllText).ToArray()
        Assert.Equal(2, moved.Length)
        Assert.Contains(moved, Function(text) text.Contains("Subject: Q2"))

        ' The messages migrated before the rename, in the renamed folder and in its subfolder, are deleted at the source.
        harness.Element("Message", "alice-m3").Remove()
        harness.Element("Message", "alice-m5").Remove()
        harness.SaveDocument()
        harness.Migrate("alice", "alice-pw")

        Assert.Empty(harness.Messages("Inbox/Archive"))
        ' The one file left is the message added after the rename.
        Assert.Equal("Subject: Q2", File.ReadAllLines(harness.Messages("Inbox/Archive/2026").Single())(0))
    End Sub

    <Fact>
    Public Sub SecondRunRemovesAMessageDeletedAtTheSourceAndItsIndexEntry()
        Dim harness As New Harness()
        harness.Migrate("alice", "alice-pw")
        ' The index maps file names to source items. Removing an item at the source must remove
        ' both its file and its index entry and leave the other file's text as it was.
        Dim report As String = harness.Messages("Inbox").First(Function(message) File.ReadAllText(message).Contains("Subject: Report"))
        Dim lunch As String = harness.Messages("Inbox").First(Function(message) message <> report)
        Dim lunchText As String = File.ReadAllText(lunch)
        Dim index As String = Path.Combine(harness.DataDirectory, "Migration", "EWS", "alice@main", "Inbox", "index.xml")
        Assert.Contains(Path.GetFileName(report), File.ReadAllText(index))

        harness.Element("Message", "alice-m2").Remove()
        harness.SaveDocument()
        harness.Migrate("alice", "alice-pw")

        Assert.Equal(New String() {lunch}, harness.Messages("Inbox"))
        Assert.Equal(lunchText, File.ReadAllText(lunch))
        Assert.DoesNotContain(Path.GetFileName(report), File.ReadAllText(index))
        Assert.Contains(Path.GetFileName(lunch), File.ReadAllText(index))
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsTheHierarchySyncOnIts401Path()
        Dim harness As New Harness()
        ' A 401 doesn't throw out of the run: the hierarchy sync logs the failure, and the mailbox
        ' stops before any folder is created.
        Dim log As String = harness.Migrate("alice", "wrong")
        Assert.Contains("SynchroniseFolderHierarchy::Exception/Failure::The request failed. The remote server returned an error: (401) Unauthorized.", log)
        Assert.Contains("MigrateMailbox:: Failed to sync folder hierarchy", log)
        Assert.False(Directory.Exists(harness.Folder("Inbox")))
    End Sub

    <Fact>
    Public Sub TheRegistrySwitchesOffTheMigrationOfEMails()
        Dim harness As New Harness()
        ' With mail switched off the inbox directory still exists, since Messages would throw
        ' otherwise, but it holds no messages; contacts and calendar items are still migrated.
        File.WriteAllText(Path.Combine(harness.DataDirectory, "registry.txt"), "Services\Migration\EWS Migrate MAI=0" & vbLf)
        Dim log As String = harness.Migrate("alice", "alice-pw")
        Assert.Empty(harness.Messages("Inbox"))
        Assert.Contains("Item does not have a migration option for IPM.Note", log)
        Assert.Equal(2, Directory.GetFiles(harness.Folder("Contacts"), "*.VCF").Length)
        Assert.Equal(4, Directory.GetFiles(harness.Folder("Calendar"), "*.CAL").Length)
    End Sub

    <Fact>
    Public Sub ForceCalClearsOnlyTheCalendarsIndexAndOnlyOnItsFirstPage()
        Dim harness As New Harness()
        File.WriteAllText(Path.Combine(harness.DataDirectory, "registry.txt"), "Services\Migration\EWS Force CAL=1" & vbLf)
        ' Forcing the calendar clears its index, and a page size of 1 syncs the four items over
        ' four pages; all four entries remaining shows the clear happens on the first page only.
        harness.Migrate("alice", "alice-pw", ResultSetLimit:=1)
        Dim index As String = Path.Combine(harness.DataDirectory, "Migration", "EWS", "alice@main", "Calendar", "index.xml")
        Assert.Equal(4, Text.RegularExpressions.Regex.Matches(File.ReadAllText(index), "<CylaTiaId>").Count)

        harness.Element("Message", "alice-m2").Remove()
        harness.SaveDocument()
        ' The inbox index survives the forced calendar run, so a message deleted at the source is
        ' still removed on the next run.
        harness.Migrate("alice", "alice-pw")
        Assert.Single(harness.Messages("Inbox"))
    End Sub

    <Fact>
    Public Sub CertificateValidationAcceptsSelfSignedAndRefusesOtherChainErrorsUnlessBypassed()
        Dim harness As New Harness()
        Dim errors As SslPolicyErrors = SslPolicyErrors.RemoteCertificateChainErrors
        ' A certificate with no policy errors is accepted whatever it is. With only chain errors a
        ' self-signed certificate passes, but it fails once a name mismatch is added, and one
        ' issued by an unknown CA fails too.
        Assert.True(ExchangeWSMigrationStrategyWorker.ValidateCertificate(Nothing, Harness.IssuedByUnknownCA, Nothing, SslPolicyErrors.None))
        Assert.True(ExchangeWSMigrationStrategyWorker.ValidateCertificate(Nothing, Harness.SelfSigned, Harness.BuiltChain(Harness.SelfSigned), errors))
        Assert.False(ExchangeWSMigrationStrategyWorker.ValidateCertificate(Nothing, Harness.SelfSigned, Harness.BuiltChain(Harness.SelfSigned), errors Or SslPolicyErrors.RemoteCertificateNameMismatch))
        Assert.False(ExchangeWSMigrationStrategyWorker.ValidateCertificate(Nothing, Harness.IssuedByUnknownCA, Harness.BuiltChain(Harness.IssuedByUnknownCA), errors))

        ' The bypass switch is written after the earlier calls and still takes effect, so those
        ' calls don't fix its value.
        File.WriteAllText(Path.Combine(harness.DataDirectory, "registry.txt"), "Migration\ExchangeWS\Bypass Certificate Validation=1" & vbLf)
        Assert.True(ExchangeWSMigrationStrategyWorker.ValidateCertificate(Nothing, Harness.IssuedByUnknownCA, Harness.BuiltChain(Harness.IssuedByUnknownCA), errors))
    End Sub

End Class
