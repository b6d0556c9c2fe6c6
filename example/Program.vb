' Does the host's part for one mailbox: lists the wizard, configures, validates and tests the
' strategy, clones it as the host does for each queued mailbox, then runs the clone's worker and
' prints the progress and the activity log.
Imports System.ComponentModel
Imports System.IO
Imports CylaTia
Imports CylaTia.Migration.Exchange
Imports CylaTia.Migration.Interface

Module Program

    Function Main(ByVal args As String()) As Integer
        ' Fewer than seven arguments print usage and exit with 2, which is distinct from the 1
        ' returned for a rejected configuration, a failed test or a failed run.
        If args.Length < 7 Then
            Console.WriteLine("usage: Example.exe <server document URL> <postoffice> <mailbox> <username> <password> <e-mail address> <data directory> [<service username> <service password>]")
            Return 2
        End If
        ' The path is resolved against the current directory here, so a relative argument such as
        ' data is already absolute before the wizard and strategy are created.
        CylaTiaConfiguration.DataDirectory = Path.GetFullPath(args(6))

        Dim wizard As New ExchangeMigrationWizard()
        Dim wizardType As Type = wizard.GetType()
        Dim icons As IconAttribute = CType(Attribute.GetCustomAttribute(wizardType, GetType(IconAttribute)), IconAttribute)
        Dim resources As String() = wizardType.Assembly.GetManifestResourceNames()
        Console.WriteLine("Wizard: " & CType(Attribute.GetCustomAttribute(wizardType, GetType(DisplayNameAttribute)), DisplayNameAttribute).DisplayName)
        Console.WriteLine("Description: " & CType(Attribute.GetCustomAttribute(wizardType, GetType(DescriptionAttribute)), DescriptionAttribute).Description)
        Console.WriteLine("Failed-authentication capturing: " & CType(wizard.Source, FailedAuthenticationsMigrationSource).FailedAuthenticationCapturing)
        ' Contains here is the LINQ extension on the resource name array, so it is an exact,
        ' case-sensitive match against each manifest resource name.
        Console.WriteLine("Large icon found: " & resources.Contains(icons.LargeIconName))
        Console.WriteLine("Small icon found: " & resources.Contains(icons.SmallIconName))

        ' Only the first listed strategy type is used, and Activator needs it to have a public
        ' parameterless constructor; the cast two steps down assumes it is the Exchange
        ' web-services strategy.
        Dim strategy As MigrationStrategy = CType(Activator.CreateInstance(wizard.Source.AvailableMigrationStrategies(0)), MigrationStrategy)
        Console.WriteLine("Strategy: " & strategy.Name)
        Dim configuration As ExchangeWSMigrationStrategy = CType(strategy, ExchangeWSMigrationStrategy)
        configuration.ServiceUrl = args(0)
        ' Service credentials are set only when both the eighth and ninth arguments exist, so with
        ' exactly eight arguments the eighth is ignored.
        If args.Length >= 9 Then
            configuration.ServiceUsername = args(7)
            configuration.ServicePassword = args(8)
        End If

        Dim message As String = ""
        ' After a False result, message holds the reason; the same variable is reused for the
        ' configuration test.
        If Not strategy.Validate(message) Then
            Console.WriteLine("Invalid configuration: " & message)
            Return 1
        End If
        If strategy.CanTestConfiguration Then
            If Not strategy.TestConfiguration(message) Then
                Console.WriteLine("Configuration test failed: " & message)
                Return 1
            End If
            Console.WriteLine("Configuration test passed")
        End If

        Dim operation As New MailboxMigrationOperation() With {.Postoffice = args(1), .Mailbox = args(2), .Username = args(3), .Password = args(4), .EmailAddress = args(5)}
        ' The worker comes from a clone, so the strategy configured above is not the instance that
        ' runs.
        Dim worker As MigrationStrategyWorker = strategy.Clone().GetExecutionWorker(operation)
        Dim logFile As String = MigrationStrategyWorker.GetMigrationFlagFileName(operation.Postoffice, operation.Mailbox)
        ' The log may already hold earlier runs. Its length now (say 1200 bytes) becomes the
        ' offset seeked to below, so only what this run appended is printed; a missing file starts
        ' at 0.
        Dim logStart As Long = If(File.Exists(logFile), New FileInfo(logFile).Length, 0)
        Dim failure As Exception = Nothing
        Try
            worker.Run()
        Catch ex As Exception
            failure = ex
        End Try

        Console.WriteLine("Progress: " & worker.CompletedWork & " of " & worker.TotalWork & " folders")
        Console.WriteLine("Activity log (" & logFile & "):")
        Using reader As New StreamReader(logFile)
            ' Seeking the base stream before the first read keeps the reader's buffer aligned with
            ' the byte offset.
            reader.BaseStream.Seek(logStart, SeekOrigin.Begin)
            Console.Write(reader.ReadToEnd())
        End Using
        If failure IsNot Nothing Then
            Console.WriteLine("The run ended with: " & failure.ToString())
            Return 1
        End If
        Return 0
    End Function

End Module
