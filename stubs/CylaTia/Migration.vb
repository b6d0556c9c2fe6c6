' Stand-in for the host's migration interface: the wizard, source, strategy and worker base
' classes that the host loads the plug-in through, and the migration queue's state directory.
' Plain, written from the plug-in's callers; the host program itself is not rebuilt.
Imports System.IO

Namespace CylaTia.Migration.Interface

    Public MustInherit Class MigrationSource
        Public MustOverride ReadOnly Property AvailableMigrationStrategies As List(Of Type)
    End Class

    Public MustInherit Class FailedAuthenticationsMigrationSource
        Inherits MigrationSource

        Protected MustOverride ReadOnly Property AutomaticallyEnableFailedAuthenticationCapturing As Boolean

        ''' <summary>What the host reads to decide whether to capture failed authentications.</summary>
        Public ReadOnly Property FailedAuthenticationCapturing As Boolean
            Get
                Return AutomaticallyEnableFailedAuthenticationCapturing
            End Get
        End Property
    End Class

    Public MustInherit Class GenericServerMigrationWizard
        Public MustOverride ReadOnly Property Source As MigrationSource
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class IconAttribute
        Inherits Attribute
        Public Property LargeIconName As String
        Public Property SmallIconName As String
    End Class

    Public Class MailboxMigrationOperation
        Public Property Postoffice As String
        Public Property Mailbox As String
        Public Property Username As String
        Public Property Password As String
        Public Property EmailAddress As String
    End Class

    Public MustInherit Class MigrationStrategy
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Executable As Boolean
        Public MustOverride ReadOnly Property CanTestConfiguration As Boolean
        Public MustOverride Function TestConfiguration(ByRef Message As String) As Boolean
        Public MustOverride Function GetExecutionWorker(MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
        Protected MustOverride Sub CopyConfiguration(Target As MigrationStrategy)
        Protected MustOverride Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean

        ''' <summary>The host validates a configuration before it runs any worker.</summary>
        Public Function Validate(ByRef ErrorDescription As String) As Boolean
            Return ValidateStrategySpecificConfiguration(ErrorDescription)
        End Function

        ''' <summary>The host clones the configured strategy for each queued mailbox.</summary>
        Public Function Clone() As MigrationStrategy
            Dim target As MigrationStrategy = CType(Activator.CreateInstance(Me.GetType()), MigrationStrategy)
            CopyConfiguration(target)
            Return target
        End Function
    End Class

    Public MustInherit Class MigrationStrategyWorker
        Private ReadOnly _MailboxOperation As MailboxMigrationOperation

        Protected Sub New(ByVal MailboxOperation As MailboxMigrationOperation)
            _MailboxOperation = MailboxOperation
        End Sub

        Protected ReadOnly Property MailboxOperation As MailboxMigrationOperation
            Get
                Return _MailboxOperation
            End Get
        End Property

        Protected MustOverride Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)

        ''' <summary>The host's call: migrates the worker's mailbox; an exception ends the run.</summary>
        Public Sub Run()
            MigrateMailbox(_MailboxOperation)
        End Sub

        Public Property CancellationPending As Boolean
        Public Property TotalWork As Integer
        Public Property CompletedWork As Integer

        Protected Sub ResetProgress()
            TotalWork = 0
            CompletedWork = 0
        End Sub

        Protected Sub IncrementProgress(ByVal Status As String)
            CompletedWork += 1
        End Sub

        Public Shared Function GetMigrationFlagFileName(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Dim directory As DirectoryInfo = CylaTia.Migration.Api.MigrationQueue.MigrationStateDirectory
            directory.Create()
            Return Path.Combine(directory.FullName, String.Format("{0}@{1}.log", Mailbox, Postoffice))
        End Function
    End Class

End Namespace

Namespace CylaTia.Migration.Api

    Public Class MigrationQueue
        Public Shared ReadOnly Property MigrationStateDirectory As DirectoryInfo
            Get
                Return New DirectoryInfo(Path.Combine(CylaTia.CylaTiaConfiguration.DataDirectory, "Migration"))
            End Get
        End Property
    End Class

End Namespace
