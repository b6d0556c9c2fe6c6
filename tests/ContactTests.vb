Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>Job 6: contacts become store items with their properties.</summary>
Public Class ContactTests

    ''' <summary>
    ''' Reads the text of every .VCF file in the contacts folder; callers then pick one contact by a
    ''' line that only it has.
    ''' </summary>
    Private Shared Function Contacts(ByVal Harness As Harness) As String()
        Return Directory.GetFiles(Harness.Folder("Contacts"), "*.VCF").Select(AddressOf File.ReadAllText).ToArray()
    End Function

    ''' <summary>
    ''' Builds the UTF-8 base64 encoded-word form expected for values with non-ASCII characters;
    ''' ASCII values such as the middle name are written plain.
    ''' </summary>
    Private Shared Function Encoded(ByVal Text As String) As String
        Return "=?UTF-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(Text)) & "?="
    End Function

    <Fact>
    Public Sub ContactsBecomeStoreItemsWithTheirProperties()
        Dim harness As New Harness()
        harness.Migrate("alice", "alice-pw")

        Assert.All(Directory.GetFiles(harness.Folder("Contacts"), "*.VCF"), Sub(file) Assert.Matches("^[0-9A-F]{32}\.VCF$", Path.GetFileName(file)))
        Dim joerg As String = Contacts(harness).Single(Function(text) text.Contains("PR_NICKNAME: Jo"))
        Dim desk As String = Contacts(harness).Single(Function(text) text.Contains("PR_DISPLAY_NAME: Front Desk"))
        ' Addresses are street;city;state;postal code;country, with empty fields kept. The photo's
        ' base64 starts on a new line and is folded with CRLF plus a space.
        For Each expected As String In {"PR_DISPLAY_NAME: " & Encoded("Jörg Müller"), "PR_GIVEN_NAME: " & Encoded("Jörg"), "PR_SURNAME: " & Encoded("Müller"),
                                        "PR_MIDDLE_NAME: Karl", "PR_DISPLAY_NAME_PREFIX: Dr.", "PR_SENSITIVITY: Personal", "PR_COMPANY_NAME: Acme", "PR_DEPARTMENT_NAME: Sales",
                                        "PR_NOTE_UNICODE: Met at the trade fair.", "PR_ASSISTANT: Eva Schulz", "PR_BUSINESS_HOME_PAGE: https://acme.example.com",
                                        "PR_EMAIL1_ADDRESS: joerg.mueller@acme.example.com", "PR_EMAIL3_ADDRESS: jo@example.org",
                                        "PR_BUSINESS_TELEPHONE_NUMBER: +49 89 1234567", "PR_HOME_TELEPHONE_NUMBER: +49 8161 98765",
                                        "PR_MOBILE_TELEPHONE_NUMBER: +49 170 5550100", "PR_BUSINESS_FAX_NUMBER: +49 89 1234568", "PR_PAGER_TELEPHONE_NUMBER: 4711",
                                        "PR_BUSINESS_ADDRESS: " & Encoded("Hauptstraße 1;München;Bayern;80331;Germany"), "PR_HOME_ADDRESS: Gartenweg 5;Freising;;85354;",
                                        "PR_IM_ADDRESS1: jo@chat.example.com", "PR_BIRTHDAY: 05/17/1980 00:00:00",
                                        "PR_ATTACHMENT_CONTACTPHOTO: " & vbCrLf & " iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAAC0lEQVR4nGNgAAIAAAUAAXpeqz8A" & vbCrLf & " AAAASUVORK5CYII=" & vbCrLf}
            Assert.Contains(expected, joerg)
        Next
        ' Missing e-mail and address slots are left out, and the third e-mail address keeps its
        ' own slot even though the second is missing.
        Assert.DoesNotContain("PR_EMAIL2_ADDRESS", joerg)
        Assert.DoesNotContain("PR_OTHER_ADDRESS", joerg)
        ' A contact with only a display name yields just these two lines after the first, so
        ' sensitivity defaults to Normal and unset properties are not written.
        Assert.Equal({"PR_SENSITIVITY: Normal", "PR_DISPLAY_NAME: Front Desk"}, desk.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Skip(1))
    End Sub

    <Fact>
    Public Sub AChangedContactIsRewrittenOnTheNextRun()
        Dim harness As New Harness()
        harness.Migrate("alice", "alice-pw")
        Dim files As String() = Directory.GetFiles(harness.Folder("Contacts"))

        harness.Element("Contact", "alice-c1").SetAttributeValue("CompanyName", "Globex")
        harness.SaveDocument()
        harness.Migrate("alice", "alice-pw")

        ' Unchanged file names show the contact was rewritten in place, and a single company line
        ' shows the old value was replaced, not appended.
        Assert.Equal(files, Directory.GetFiles(harness.Folder("Contacts")))
        Dim joerg As String = Contacts(harness).Single(Function(text) text.Contains("PR_NICKNAME: Jo"))
        Assert.Contains("PR_COMPANY_NAME: Globex", joerg)
        Assert.Single(Text.RegularExpressions.Regex.Matches(joerg, "PR_COMPANY_NAME"))
    End Sub

    <Fact>
    Public Sub TheRegistryOptionLogsTheContactsProperties()
        Dim harness As New Harness()
        Assert.DoesNotContain("Importing contact:", harness.Migrate("alice", "alice-pw"))

        ' A second harness points the shared data directory at a fresh folder, so its registry
        ' file applies and its contacts are imported again with logging on.
        Dim other As New Harness()
        File.WriteAllText(Path.Combine(other.DataDirectory, "registry.txt"), "Services\Migration\Log VCF Properties=1" & vbLf)
        Dim log As String = other.Migrate("alice", "alice-pw")
        Assert.Contains("Importing contact:", log)
        Assert.Contains("Property name: CompanyName : Acme", log)
        Assert.Contains("Property name: DisplayName : Front Desk", log)
    End Sub

End Class
