Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Linq
Imports CylaTia
Imports CylaTia.Migration.Exchange
Imports CylaTia.Migration.Interface
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A data directory and a copy of the sample server document in a new temp folder, and the
''' host's steps: the strategy from the wizard's source, and a worker from the strategy.
''' </summary>
Public Class Harness
    ''' <summary>
    ''' DataDirectory is a fresh folder under this harness's temp root. DocumentPath is the saved
    ''' copy that a run reads, and Document is the in-memory copy that tests edit before saving.
    ''' </summary>
    Public ReadOnly DataDirectory As String
    Public ReadOnly DocumentPath As String
    Public ReadOnly Document As XDocument

    Public Sub New()
        ' A GUID without dashes makes each harness's root distinct, so files from one test don't
        ' carry over into another.
        Dim root As String = Path.Combine(Path.GetTempPath(), "ews-tests-" & Guid.NewGuid().ToString("N"))
        DataDirectory = Path.Combine(root, "data")
        Directory.CreateDirectory(DataDirectory)
        ' The configuration's data directory is shared state that each new harness repoints, which
        ' is why the assembly runs its tests one at a time.
        CylaTiaConfiguration.DataDirectory = DataDirectory
        DocumentPath = Path.Combine(root, "exchange.xml")
        ' The sample server document is loaded from beside the test assembly and saved into the
        ' temp root, so each test changes only its own copy.
        Document = XDocument.Load(Path.Combine(Path.GetDirectoryName(GetType(Harness).Assembly.Location), "exchange.xml"))
        SaveDocument()
    End Sub

    Public ReadOnly Property Url As String
        Get
            ' The strategy's service URL is the file URI of the saved copy, so a run sees whatever
            ' SaveDocument last wrote, not unsaved in-memory edits.
            Return New Uri(DocumentPath).AbsoluteUri
        End Get
    End Property

    Public Sub SaveDocument()
        Document.Save(DocumentPath)
    End Sub

    Public Function Element(ByVal Name As String, ByVal Id As String) As XElement
        ' Matches by Id among all elements with that name; an element without an Id gives Nothing
        ' and doesn't match, and First throws when no element matches.
        Return Document.Descendants(Name).First(Function(e) CStr(e.Attribute("Id")) = Id)
    End Function

    Public Shared Function NewStrategy() As ExchangeWSMigrationStrategy
        ' Creates the first strategy type that the wizard's source offers, through its
        ' parameterless constructor, as the host does.
        Return CType(Activator.CreateInstance(New ExchangeMigrationWizard().Source.AvailableMigrationStrategies(0)), ExchangeWSMigrationStrategy)
    End Function

    ''' <summary>Runs one mailbox's worker and returns what this run wrote to the activity log.</summary>
    Public Function Migrate(ByVal Username As String, ByVal Password As String, Optional ByVal Mailbox As String = "alice", Optional ByVal ServiceUsername As String = Nothing, Optional ByVal ServicePassword As String = Nothing, Optional ByVal ResultSetLimit As Integer = 50) As String
        Dim strategy As ExchangeWSMigrationStrategy = NewStrategy()
        strategy.ServiceUrl = Url
        strategy.ServiceUsername = ServiceUsername
        strategy.ServicePassword = ServicePassword
        Dim operation As New MailboxMigrationOperation() With {.Postoffice = "main", .Mailbox = Mailbox, .Username = Username, .Password = Password, .EmailAddress = Mailbox & "@example.com"}
        ' The log is the mailbox's migration flag file, which grows across runs; its length before
        ' the run lets only this run's text be returned.
        Dim logFile As String = MigrationStrategyWorker.GetMigrationFlagFileName("main", Mailbox)
        Dim start As Integer = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        Dim worker As ExchangeWSMigrationStrategyWorker = CType(strategy.GetExecutionWorker(operation), ExchangeWSMigrationStrategyWorker)
        ' Sets the page size for folder content sync; a limit of 1 syncs one item per page.
        worker.FolderContentSynchronisationResultSetLimit = ResultSetLimit
        worker.Run()
        Return File.ReadAllText(logFile).Substring(start)
    End Function

    Public Function Folder(ByVal RelativePath As String, Optional ByVal Mailbox As String = "alice") As String
        ' Mailbox folders live under the data directory, in a postoffice folder named main and
        ' then a folder for the mailbox.
        Return Path.Combine(DataDirectory, "main", Mailbox, RelativePath)
    End Function

    Public Function Messages(ByVal RelativePath As String, Optional ByVal Mailbox As String = "alice") As String()
        ' Counts only .MAI files directly in the folder; Directory.GetFiles throws if the folder
        ' doesn't exist.
        Return Directory.GetFiles(Folder(RelativePath, Mailbox), "*.MAI")
    End Function

    ''' <summary>Self-signed (subject = issuer) and one issued by an unknown CA.</summary>
    Public Shared ReadOnly SelfSigned As New X509Certificate2(Convert.FromBase64String("MIICDjCCAXegAwIBAgIUWZ9qMP82vxAUjeMFt8af+oScNWMwDQYJKoZIhvcNAQELBQAwGDEWMBQGA1UEAwwNZXhjaGFuZ2UudGVzdDAgFw0yNjEyMTYwMzAyMjFaGA8yMTI2MTEyMjAzMDIyMVowGDEWMBQGA1UEAwwNZXhjaGFuZ2UudGVzdDCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEA1rgoLpHROpCaKm6ZQ1/jc8VOHVV6dprxFQ1+sZ3hqR2n+arJ1STnBbGNcanaZgx8zgDZ84v+2CN+Z0HPbV0GX4r8viyMaQ/y9imO0tVZ4/bOi9aaYcDLqYeDDeSl1QAWxUZWDQtKPA4+uhEvDHubsf6PTZKXfDeJf1FsPZYNEgMCAwEAAaNTMFEwHQYDVR0OBBYEFD1gIXJweL+IEeuYf0tkqfcSG//xMB8GA1UdIwQYMBaAFD1gIXJweL+IEeuYf0tkqfcSG//xMA8GA1UdEwEB/wQFMAMBAf8wDQYJKoZIhvcNAQELBQADgYEAeCPaK5U2TMFJ3D2GjL5MJjTLwPkucz5/98F7pvNlfxJX+EBPl2dLzcMuIlieIfgSN9rZcXf60Xsogj+vgdRWnhg+HBcf7CmFJgR+SJ/hM75yH7mJHxZS2adI2ubdX0iD6gWrvL/vShrqc9+Qp1PzmqmK8CX6egsHJxaHo2EeAlQ="))
    Public Shared ReadOnly IssuedByUnknownCA As New X509Certificate2(Convert.FromBase64String("MIIBqjCCARMCFFYXTIp9UgrhezdV23gpMVT4W8aTMA0GCSqGSIb3DQEBCwUAMBIxEDAOBgNVBAMMB1Rlc3QgQ0EwIBcNMjYxMjE2MDMwMjIxWhgPMjEyNjExMjIwMzAyMjFaMBQxEjAQBgNVBAMMCW1haWwudGVzdDCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEA0g9idMAD8nY5zSNEDybu8M5FuMBd6s7JnbSkH8OVRuptZz3oXDhn5pme9TrQBhQIJmx4HDpP6ePVjIp/ZcpkGLVLsTHkLvrFII/GufhOuD7vjtmY5nkPTax5+lk4TcUZJUR5/sLzlfl7FrTecKGNena1Ex60ZqsDRy+eDzPofqsCAwEAATANBgkqhkiG9w0BAQsFAAOBgQBzwva4pw0HdG0PAr+B/L8ovOAamLgDAatV8pklA9jAfXKf8JgOHGPpKm4hCCNQKgTaOz28rznmeqUq4DYWm9kn+rp0xeQ14jD9+P5+mt4ErQ+S3j4CuMyt3S7Gc0c5q3Z25/brQ+vzvKmLcAUuJ1QFx4NDuRWcesiLc/kXNxNvLA=="))

    Public Shared Function BuiltChain(ByVal Certificate As X509Certificate2) As X509Chain
        Dim chain As New X509Chain()
        ' Revocation isn't checked, so building the chain needs no network; the chain is returned
        ' with whatever status Build left, for the validation callback.
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
        chain.Build(Certificate)
        Return chain
    End Function
End Class
