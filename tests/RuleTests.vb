Imports System.IO
Imports CylaTia.Migration.Exchange
Imports Microsoft.Exchange.WebServices.Data
Imports Xunit

''' <summary>The rules the jobs rest on.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Gives each call a fresh random folder id, so folders with the same name and parent still
    ''' count as distinct folders.
    ''' </summary>
    Private Shared Function NewFolder(ByVal Name As String, ByVal ParentId As String) As Folder
        Return New Folder(New FolderId(Guid.NewGuid().ToString()), Name, "IPF.Note", New FolderId(ParentId))
    End Function

    <Fact>
    Public Sub FolderIdsAreUniqueUnderTheirParentEncodedAndStorable()
        Dim harness As New Harness()
        Dim state As New MailboxSynchronisationState(New DirectoryInfo(Path.Combine(harness.DataDirectory, "state")), "alice", "main")
        state.AddFolder(New FolderId("inbox"), "/Inbox")

        ' Each expected id is recorded before the next lookup, so a second and third "Notes" under
        ' the Inbox get " - 2" and " - 3".
        For Each expected As String In {"/Inbox/Notes", "/Inbox/Notes - 2", "/Inbox/Notes - 3"}
            Dim folder As Folder = NewFolder("Notes", "inbox")
            Assert.Equal(expected, state.GetCylaTiaIdForFolder(folder))
            state.AddFolder(folder.Id, expected)
        Next
        ' A parent id the state has never recorded makes the folder a top-level path.
        Assert.Equal("/Notes", state.GetCylaTiaIdForFolder(NewFolder("Notes", "unknown-parent")))
        ' A trailing dot is stored as "._".
        Assert.Equal("/Inbox/Notes._", state.GetCylaTiaIdForFolder(NewFolder("Notes.", "inbox")))
        ' Both slash and backslash become underscores, so a name cannot add path levels.
        Assert.Equal("/Inbox/a_b_c", state.GetCylaTiaIdForFolder(NewFolder("a/b\c", "inbox")))
        ' Non-ASCII letters and "&" are written in the modified UTF-7 form IMAP uses for mailbox
        ' names: "ü" becomes "&APw-" and "&" becomes "&-".
        Assert.Equal("/Inbox/Entw&APw-rfe &- Co", state.GetCylaTiaIdForFolder(NewFolder("Entwürfe & Co", "inbox")))
    End Sub

    <Fact>
    Public Sub MailboxStateSavesAndLoadsAndAnUnreadableFileGivesNothing()
        Dim harness As New Harness()
        Dim storage As New DirectoryInfo(Path.Combine(harness.DataDirectory, "state"))
        Dim state As New MailboxSynchronisationState(storage, "alice", "main")
        state.FolderHierarchySyncState = "hierarchy-state"
        state.AddFolder(New FolderId("inbox"), "/Inbox", "IPF.Note")
        ' The lookup uses a new FolderId with the same string, so the folder index matches ids by
        ' value.
        state.Folders(New FolderId("inbox")).SyncState = "items-state"
        state.Folders(New FolderId("inbox")).AddItem(New ItemId("m1"), "A.MAI")
        state.Save()

        Dim loaded As MailboxSynchronisationState = MailboxSynchronisationState.Load(storage, "alice", "main")
        Assert.Equal("hierarchy-state", loaded.FolderHierarchySyncState)
        Dim folder As FolderSynchronisationState = loaded.Folders(New FolderId("inbox"))
        Assert.Equal(New String() {"/Inbox", "items-state", "A.MAI"}, New String() {folder.CylaTiaId, folder.SyncState, folder.Items(New ItemId("m1")).CylaTiaId})
        ' Both indexes of the loaded state point to one shared folder object.
        Assert.Same(folder, loaded.FoldersByCylaTiaId("/Inbox"))

        ' A user with no saved file loads as an empty state, not as Nothing.
        Assert.Empty(MailboxSynchronisationState.Load(storage, "bob", "main").Folders)
        File.WriteAllText(Path.Combine(storage.FullName, "alice@main.xml"), "not a sync state")
        Assert.Null(MailboxSynchronisationState.Load(storage, "alice", "main"))
    End Sub

    <Fact>
    Public Sub AnUnreadableSyncStateStopsTheRun()
        Dim harness As New Harness()
        Dim storage As String = Path.Combine(harness.DataDirectory, "Migration", "EWS")
        Directory.CreateDirectory(storage)
        File.WriteAllText(Path.Combine(storage, "alice@main.xml"), "<broken")
        ' A broken state file makes the run log this error and stop before any folder is created.
        Assert.Contains("MigrateMailbox:: Invalid Sync State", harness.Migrate("alice", "alice-pw"))
        Assert.False(Directory.Exists(harness.Folder("Inbox")))
    End Sub

    <Fact>
    Public Sub ItemChangesAreFetchedPageByPageUntilNoMoreAreAvailable()
        Dim harness As New Harness()
        ' A limit of one forces one item per page, so each message needs its own fetch.
        Dim log As String = harness.Migrate("alice", "alice-pw", ResultSetLimit:=1)
        Assert.Equal(2, harness.Messages("Inbox").Length)
        ' Two pages for the Inbox's two messages, one for Projects, two for the contacts and four for the appointments.
        Assert.Equal(9, Text.RegularExpressions.Regex.Matches(log, "Imported 1 items").Count)
    End Sub

    <Fact>
    Public Sub ReadHeaderGoesBeforeTheFirstBlankLineOnly()
        Dim migrator As New EmailMessageMigrator()
        Dim result As String = migrator.AppendHeaderToMIME("Subject: A" & vbCrLf & vbCrLf & "Body" & vbCrLf & vbCrLf & "More", "X-Read", "1")
        ' Only the first blank line gets the header. The split leaves a final empty entry because
        ' the output ends with a newline.
        Assert.Equal(New String() {"Subject: A", "X-Read: 1", "", "Body", "", "More", ""}, result.Split(New String() {Environment.NewLine}, StringSplitOptions.None))
        ' Without a blank line no header is added, and only a line ending is appended.
        Assert.Equal("Subject: A" & Environment.NewLine, migrator.AppendHeaderToMIME("Subject: A", "X-Read", "1"))
    End Sub

End Class
