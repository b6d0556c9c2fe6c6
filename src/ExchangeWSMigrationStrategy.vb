Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data

Imports System.ComponentModel
Imports CylaTia.Migration.Interface
Imports System.Security.Authentication
Imports System.Net

''' <summary>
''' Option flags held as Integer values rather than Boolean.
''' </summary>
Public Class ExchangeWSSettings

    Public Property MigrateCalendars As Integer
    Public Property AlwaysMigrateCalendar As Integer

    Public Property MigrateContacts As Integer
    Public Property MigrateEmails As Integer

    Public Property LogCalendarProperties As Integer

    Public Property LogContactProperties As Integer

End Class

<DisplayName("Exchange Web Services")>
Public Class ExchangeWSMigrationStrategy
    Inherits MigrationStrategy

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Exchange Web Services"
        End Get
    End Property

    ''' <summary>
    ''' Exchange2010_SP2 unless the user picks another version.
    ''' </summary>
    <Category("General")>
    <Description("The version of Exchange which the target server is running.")>
    Public Property Version As Microsoft.Exchange.WebServices.Data.ExchangeVersion = Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2

    ''' <summary>
    ''' Hidden from the property grid and False by default, so in practice ServiceUrl must be filled
    ''' in to pass validation.
    ''' </summary>
    <Browsable(False)>
    <Category("Advanced")>
    <DefaultValue(False)>
    <Description("Controls whether to automatically discover the URL for connecting to the Exchange server. If Autodiscover is not selected, the URL must be provided.")>
    <DisplayName("Autodiscover")>
    Public Property AutodiscoverUrl As Boolean = False

    <Category("General")>
    <Description("The URL for connecting to the Exchange server.")>
    <DisplayName("URL")>
    Public Property ServiceUrl As String

    <Category("Advanced")>
    <Description("The service account username for impersonation. Optional.")>
    <DisplayName("Optional Service Username")>
    Public Property ServiceUsername As String

    <Category("Advanced")>
    <Description("The service account password for impersonation. Optional.")>
    <DisplayName("Optional Service Password")>
    Public Property ServicePassword As String

    <Category("Advanced")>
    <Description("Controls whether to accept a self-signed security certificate.")>
    <DisplayName("Accept Self-Signed Certificate")>
    Public Property AcceptSelfSignedCertificate As Boolean = False


    Public Overrides ReadOnly Property Executable As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a new worker tied to the given mailbox operation and to this strategy's
    ''' settings.
    ''' </summary>
    Public Overrides Function GetExecutionWorker(MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker

        Dim worker As New ExchangeWSMigrationStrategyWorker(MailboxOperation, Me)

        Return worker
    End Function

    Public Overrides ReadOnly Property CanTestConfiguration As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sends a plain web request to ServiceUrl. Any response, or a 401 Unauthorized, counts as
    ''' success; on failure Message gets the exception text and False is returned.
    ''' </summary>
    Public Overrides Function TestConfiguration(ByRef Message As String) As Boolean

        Dim success As Boolean = False

        Try

            ' ServicePointManager settings are process-wide, so this choice also applies to every
            ' later HTTPS request in the process until changed again.
            If Me.AcceptSelfSignedCertificate Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ExchangeWSMigrationStrategyWorker.ValidateCertificate
            Else
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            End If

            ' Asks for TLS 1.1 and 1.2 alongside the framework's Default set, so older servers can
            ' still negotiate.
            Dim requestedProtocols As System.Security.Authentication.SslProtocols = System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Default

            System.Net.ServicePointManager.SecurityProtocol = requestedProtocols

            ' An empty or malformed URL throws here and lands in the general Catch, whose text
            ' becomes Message.
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(Me.ServiceUrl) ' Create the web request object.
            Dim response As System.Net.WebResponse = req.GetResponse 'Get back the HTTP response for web server.

            success = True


        Catch we As WebException

            success = False

            ' Only a protocol error carries an HTTP response whose status code can be checked.
            If we.Status = WebExceptionStatus.ProtocolError Then
                'Get HttpWebResponse so you can check the HTTP status code.
                Dim httpResponse As HttpWebResponse = TryCast(we.Response, HttpWebResponse)

                If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = HttpStatusCode.Unauthorized Then
                    'this is actually a success, as the URL is correct or points to a proxied resource,
                    ' and the 401 error only means the mail system requires authentication to test the connection, so it can be ignored.
                    success = True
                End If
            End If

            ' Message is left untouched when the 401 case counted as success.
            If Not success Then
                Message = we.Message
            End If
        Catch ex As Exception
            Message = ex.Message
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Target is converted implicitly, so it must be an ExchangeWSMigrationStrategy; all six
    ''' connection settings are copied onto it.
    ''' </summary>
    Protected Overrides Sub CopyConfiguration(Target As MigrationStrategy)

        Dim targetStrategy As ExchangeWSMigrationStrategy = Target
        targetStrategy.Version = Me.Version
        targetStrategy.AutodiscoverUrl = Me.AutodiscoverUrl
        targetStrategy.ServiceUrl = Me.ServiceUrl
        targetStrategy.ServiceUsername = Me.ServiceUsername
        targetStrategy.ServicePassword = Me.ServicePassword
        targetStrategy.AcceptSelfSignedCertificate = Me.AcceptSelfSignedCertificate

    End Sub

    Protected Overrides Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean

        Dim valid As Boolean = True

        ' Example: Autodiscover False and ServiceUrl "" gives invalid; with Autodiscover True an
        ' empty URL passes.
        If Not Me.AutodiscoverUrl And String.IsNullOrEmpty(Me.ServiceUrl) Then
            valid = False
            ErrorDescription = "You must enter the URL for connecting to the Exchange server."
        End If

        Return valid
    End Function

End Class
