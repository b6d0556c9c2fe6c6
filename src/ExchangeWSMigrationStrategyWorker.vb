Imports CylaTia.Migration.Api
Imports Microsoft.Exchange.WebServices
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports CylaTia.Protocols.Exchange.WebServices
Imports CylaTia.Migration.Wizard
Imports System.IO
Imports PriraTo.IO

Public Class ExchangeWSMigrationStrategyWorker
	Inherits MigrationStrategyWorker

	''' <summary>
	''' Writes one entry to the Windows event log under the "CylaTia" source, as "subject:message";
	''' any exception from the write is swallowed, so a logging failure never interrupts the caller.
	''' </summary>
	Private Sub LogActivity(ByVal sSubject As String, ByVal sMessage As String)
		Try
			System.Diagnostics.EventLog.WriteEntry("CylaTia", sSubject & ":" & sMessage)
		Catch oEx As Exception

		End Try
	End Sub

	''' <summary>
	''' Runs one mailbox migration. It reads the settings, opens the mailbox's activity file,
	''' connects to Exchange, loads the saved sync state, and syncs the folder hierarchy. Only if
	''' that succeeds does it sync each folder's contents in turn. Every failure is written to the
	''' activity file and the event log, then rethrown.
	''' </summary>
	Protected Overrides Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)
		Dim sActivityFile As String = ""
		Try
			Dim iAlwaysMigrateEmails As Integer
			Dim iAlwaysMigrateContacts As Integer


			' Each flag comes from the registry with its default beside it; GetMigrator enables a
			' content type only when its value is exactly 1.
			Dim oEWSSettings As New ExchangeWSSettings()
			oEWSSettings.LogCalendarProperties = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "Log CAL Properties", 0)
			oEWSSettings.LogContactProperties = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "Log VCF Properties", 0)
			oEWSSettings.MigrateCalendars = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Migrate CAL", 1)
			oEWSSettings.MigrateContacts = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Migrate VCF", 1)
			oEWSSettings.MigrateEmails = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Migrate MAI", 1)
			oEWSSettings.AlwaysMigrateCalendar = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Force CAL", 0)

			iAlwaysMigrateContacts = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Force VCF", 0)
			iAlwaysMigrateEmails = CylaTia.CylaTiaRegistry.GetValue("Services\Migration", "EWS Force MAI", 0)

			' AppendText creates the file if it is missing and appends otherwise, so lines from
			' earlier runs of the same mailbox are kept.
			sActivityFile = MigrationStrategyWorker.GetMigrationFlagFileName(MailboxOperation.Postoffice, MailboxOperation.Mailbox)

			Using oActivityStream As StreamWriter = IO.File.AppendText(sActivityFile)
				' AutoFlush pushes each line to disk as it is written, so the log is complete up
				' to the point where an exception stops the run.
				oActivityStream.AutoFlush = True


				Try
					WriteActivity(oActivityStream, "MigrateMailbox: Creating EWS Migration Object")
					Dim exchangeService As ExchangeService = New ExchangeService(StrategyConfiguration.Version)

					WriteActivity(oActivityStream, "MigrateMailbox: Configuring SSL Channel")

					' ServicePointManager settings are process-wide, so this choice affects every
					' HTTPS connection in the process. Resetting the callback to Nothing stops a
					' callback set by an earlier run from carrying over.
					If (StrategyConfiguration.AcceptSelfSignedCertificate) Then
						Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf CylaTia.Migration.Exchange.ExchangeWSMigrationStrategyWorker.ValidateCertificate)
					Else
						Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
					End If

					' The protocol set is also assigned process-wide, before the first request
					' goes out.
					Dim SecurityProtocols = Security.Authentication.SslProtocols.Tls11 Or Security.Authentication.SslProtocols.Tls12 Or Security.Authentication.SslProtocols.Default
					Net.ServicePointManager.SecurityProtocol = SecurityProtocols

					' With no service account, the mailbox's own credentials are used. Otherwise
					' the service account connects and impersonates the mailbox by its SMTP
					' address.
					If String.IsNullOrEmpty(StrategyConfiguration.ServiceUsername) Then
						WriteActivity(oActivityStream, "MigrateMailbox: Configuring Credentials")
						exchangeService.Credentials = New WebCredentials(MailboxOperation.Username, MailboxOperation.Password)

					Else
						WriteActivity(oActivityStream, "MigrateMailbox: Configuring Credentials for Impersonation using service account " + StrategyConfiguration.ServiceUsername)
						exchangeService.Credentials = New WebCredentials(StrategyConfiguration.ServiceUsername, StrategyConfiguration.ServicePassword)
						WriteActivity(oActivityStream, "MigrateMailbox: Impersonated user email address is " + MailboxOperation.EmailAddress)
						exchangeService.ImpersonatedUserId = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, MailboxOperation.EmailAddress)
					End If

					WriteActivity(oActivityStream, "MigrateMailbox: Discover and Verify Service URL")

					' Autodiscover is used when it is requested or when no URL is configured; it
					' resolves the endpoint from the email address. One of the two branches must
					' set Url, or the logging call below fails on Nothing.
					If (StrategyConfiguration.AutodiscoverUrl) Or (String.IsNullOrEmpty(StrategyConfiguration.ServiceUrl)) Then
						exchangeService.AutodiscoverUrl(MailboxOperation.EmailAddress)
					Else
						exchangeService.Url = New Uri(StrategyConfiguration.ServiceUrl)
					End If

					WriteActivity(oActivityStream, "ServiceURL: " + exchangeService.Url.ToString())

					WriteActivity(oActivityStream, "MigrateMailbox:: Resetting Progress")

					' A failure to reset progress is logged but does not stop the migration.
					Try
						ResetProgress()
					Catch ex As Exception
						WriteActivity(oActivityStream, "MigrateMailbox:: ResetProgress raised an exception:" + ex.ToString())
						'Ignore.
					End Try
					Dim MailboxState As MailboxSynchronisationState

					WriteActivity(oActivityStream, "MigrateMailbox:: MailboxSynchronisationState.Load")
					' The state is read from the EWS state directory, keyed by mailbox and post
					' office.
					MailboxState = MailboxSynchronisationState.Load(SyncStateStorage, MailboxOperation.Mailbox, MailboxOperation.Postoffice)

					WriteActivity(oActivityStream, "MigrateMailbox:: SynchroniseFolderHierarchy for username " + MailboxOperation.Username)

					If MailboxState IsNot Nothing AndAlso exchangeService IsNot Nothing Then
						' A False result means Exchange rejected the credentials (401), so no
						' folder contents are synced.
						If SynchroniseFolderHierarchy(exchangeService, MailboxState, oActivityStream) Then

							WriteActivity(oActivityStream, "MigrateMailbox:: Start Synchronisation of Folders")
							If Not CancellationPending Then
								' TotalWork is the number of known folders. Progress advances once
								' per folder finished, so a cancelled run leaves progress short of
								' the total.
								TotalWork = MailboxState.Folders.Count
								WriteActivity(oActivityStream, "MigrateMailbox:: Total Folders with changes to sync = " & TotalWork)

								For Each Folder As FolderSynchronisationState In MailboxState.Folders.Values
									WriteActivity(oActivityStream, "MigrateMailbox:: Synchronizing Folder: " + Folder.CylaTiaId)

									SynchroniseFolderContents(exchangeService, MailboxState, Folder, oEWSSettings, oActivityStream)
									If Not Me.CancellationPending Then
										IncrementProgress(Nothing)
									Else
										WriteActivity(oActivityStream, "MigrateMailbox:: Cancelling folder sync.")
										Exit For
									End If

								Next
								WriteActivity(oActivityStream, "MigrateMailbox:: Completed folder sync.")
							End If
						Else
							WriteActivity(oActivityStream, "MigrateMailbox:: Failed to sync folder hierarchy")

						End If
					Else
						WriteActivity(oActivityStream, "MigrateMailbox:: Invalid Sync State")
					End If
				Catch oEx As Exception
					Try
						WriteActivity(oActivityStream, "MigrateMailbox::Exception/Failure: " & oEx.ToString())
						LogActivity("MigrateMailbox::Exception/Failure", oEx.ToString())
					Catch ex2 As Exception

					End Try
					Throw oEx
				End Try
			End Using

		Catch oEx As Exception
			LogActivity("MigrateMailbox::An error occurred when initializing the Migration Status Logging to " & sActivityFile & " : ", oEx.ToString())
			Throw oEx
		End Try
	End Sub


	''' <summary>
	''' Each line is a millisecond timestamp, a tab, then the text. A Nothing writer is ignored,
	''' which lets the sync methods leave their optional writer unset.
	''' </summary>
	Private Sub WriteActivity(ByVal wActivity As StreamWriter, ByVal sDescription As String)
		If wActivity IsNot Nothing Then
			wActivity.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & sDescription)
		End If
	End Sub

	''' <summary>
	''' Pages through Exchange's folder hierarchy changes from the stored sync state and applies
	''' each change to the local folder tree and to MailboxState. The state is saved after each page
	''' unless cancellation is pending. It returns False only when an exception message contains
	''' "401". Other exceptions inside the loop are logged and the result stays True.
	''' </summary>
	Private Function SynchroniseFolderHierarchy(ByVal Service As ExchangeService, _
												ByVal MailboxState As MailboxSynchronisationState, _
												Optional ByVal wActivity As StreamWriter = Nothing) As Boolean

		Dim bResult As Boolean = True

		Try
			Dim changedFolderCollection As Microsoft.Exchange.WebServices.Data.ChangeCollection(Of Microsoft.Exchange.WebServices.Data.FolderChange) = Nothing

			Do
				Try
					WriteActivity(wActivity, "SynchroniseFolderHierarchy::Querying Exchange Folder Hierarchy")

					' An empty sync state makes Exchange report every folder as a Create, which is
					' how the initial full sync happens.
					If (String.IsNullOrEmpty(MailboxState.FolderHierarchySyncState)) Then
						WriteActivity(wActivity, "SynchroniseFolderHierarchy::Current SyncState is empty. Doing initial sync.")
					Else
						WriteActivity(wActivity, "SynchroniseFolderHierarchy::Current SyncState size: " & MailboxState.FolderHierarchySyncState.Length)
					End If

					If (Not Microsoft.Exchange.WebServices.Data.PropertySet.FirstClassProperties Is Nothing) Then
						WriteActivity(wActivity, "SynchroniseFolderHierarchy::PropertySet Count:" & Microsoft.Exchange.WebServices.Data.PropertySet.FirstClassProperties.Count)

						changedFolderCollection = Service.SyncFolderHierarchy(Microsoft.Exchange.WebServices.Data.PropertySet.FirstClassProperties, MailboxState.FolderHierarchySyncState)

						WriteActivity(wActivity, "SynchroniseFolderHierarchy::Completed")

						If Not changedFolderCollection Is Nothing Then
							WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exchange reported " & changedFolderCollection.Count & " changes to folders")

							For Each change As Data.FolderChange In changedFolderCollection
								Dim sCylaTiaId As String = String.Empty
								Try
									Dim bFolderIsMigratable As Boolean = True
									If Not change.Folder Is Nothing Then
										' Only changes that carry a Folder object get a local id
										' and a class check. Other changes keep an empty id and
										' are treated as migratable.
										sCylaTiaId = MailboxState.GetCylaTiaIdForFolder(change.Folder)
										bFolderIsMigratable = FolderIsMigratable(change.Folder)
									End If

									Dim oFolderState As FolderSynchronisationState = Nothing
									' oFolderState stays Nothing for folders not yet in the state,
									' so Update and Delete changes for unknown folders are
									' skipped.
									MailboxState.Folders.TryGetValue(change.FolderId, oFolderState)

									If bFolderIsMigratable = True Then
										'Either create, update or delete the CylaTia or IMCEAEX representation
										Select Case change.ChangeType
											Case Data.ChangeType.Create
												Try
													If change.FolderId.FolderName.HasValue Then
														WriteActivity(wActivity, "Change reported: Create " & change.FolderId.FolderName)
													Else
														WriteActivity(wActivity, "Change reported: Create " & change.FolderId.UniqueId)
													End If
												Catch ex As Exception

												End Try

												' The local folder is created before it is added to
												' the state. If creation throws, the catch below
												' logs it and the folder is not recorded.
												CreateFolder(sCylaTiaId, change.Folder.FolderClass)
												MailboxState.AddFolder(change.FolderId, sCylaTiaId, change.Folder.FolderClass)

											Case Data.ChangeType.Update

												If oFolderState IsNot Nothing Then
													Try
														If change.FolderId.FolderName.HasValue Then
															WriteActivity(wActivity, "Change reported: Update " & change.FolderId.FolderName)
														Else
															WriteActivity(wActivity, "Change reported: Update " & change.FolderId.UniqueId)
														End If
													Catch ex As Exception

													End Try
													' The stored local path is moved to the path now
													' derived from the folder. UpdateFolder does nothing
													' when the two match apart from letter case.
													UpdateFolder(oFolderState.CylaTiaId, sCylaTiaId)
													MailboxState.UpdateFolder(change.FolderId, sCylaTiaId)
												End If

											Case Data.ChangeType.Delete

												If oFolderState IsNot Nothing Then
													Try
														If change.FolderId.FolderName.HasValue Then
															WriteActivity(wActivity, "Change reported: Delete " & change.FolderId.FolderName)
														Else
															WriteActivity(wActivity, "Change reported: Delete " & change.FolderId.UniqueId)
														End If
													Catch ex As Exception

													End Try
													' The local directory is removed before the state
													' entry, so a failed delete leaves the entry in
													' place.
													DeleteFolder(oFolderState.CylaTiaId)
													MailboxState.RemoveFolder(change.FolderId)
												End If
										End Select
									End If
								Catch ex As Exception
									WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exception occurred migrating folder: " + sCylaTiaId + ". Exception: " + ex.ToString())
								End Try
								' Cancellation is checked after each change, so a page can be left
								' partly applied.
								If Me.CancellationPending Then Exit For
							Next

						Else
							WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exchange reported an error/empty change-set")
							Throw New Exception("SynchroniseFolderHierarchy::Exchange reported an error/empty change-set")
						End If
					Else
						WriteActivity(wActivity, "SynchroniseFolderHierarchy::Invalid Property Set")
						Throw New Exception("SynchroniseFolderHierarchy::Invalid Property Set")
					End If

					' The sync state is advanced only when the run was not cancelled. A cancelled
					' page is then fetched again next time, including changes that were already
					' applied.
					If Not Me.CancellationPending Then
						MailboxState.FolderHierarchySyncState = changedFolderCollection.SyncState
						MailboxState.Save()
					End If
				Catch ex As Exception
					Try
						' An authorisation failure is detected by the message text. It sets the
						' False result that makes MigrateMailbox skip folder contents.
						If ex.Message.Contains("401") Then
							WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exception/Failure::" + ex.Message)
							bResult = False
							Exit Try
						Else
							WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exception/Failure::" + ex.ToString())
						End If
					Catch oEx2 As Exception
					End Try

				End Try

			Loop While Not Me.CancellationPending AndAlso changedFolderCollection IsNot Nothing AndAlso changedFolderCollection.MoreChangesAvailable
		Catch oEx As Exception
			Try
				WriteActivity(wActivity, "SynchroniseFolderHierarchy::Exception/Failure::" + oEx.ToString())
			Catch oEx2 As Exception
			End Try

			' Exceptions that reach here, such as ones raised outside the inner handler, are
			' logged and rethrown to MigrateMailbox.
			Throw oEx
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Makes sure the folder's local directory exists, then pages through item changes, at most
	''' FolderContentSynchronisationResultSetLimit per page. Each item is loaded with its migrator's
	''' property set, then created, updated or deleted locally. For every page that is not
	''' cancelled, it marks the item index dirty when needed, saves the sync state and logs
	''' throughput.
	''' </summary>
	Private Sub SynchroniseFolderContents(ByVal Service As ExchangeService, _
										  ByVal MailboxState As MailboxSynchronisationState, _
										  ByVal FolderState As FolderSynchronisationState, _
										  ByRef oSettings As ExchangeWSSettings, _
										  Optional ByVal wActivity As StreamWriter = Nothing)
		Try


			Dim itemchangeCollection As Microsoft.Exchange.WebServices.Data.ChangeCollection(Of ItemChange) = Nothing
			' MailboxOperation here is the worker's own member, not a parameter.
			Dim folderDirectory As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, _
																						  MailboxOperation.Mailbox, _
																						  FolderState.CylaTiaId)
			Dim sw As New Diagnostics.Stopwatch
			Dim iItemCount As Long = 0
			Dim sizeBytes As Double = 0

			Try
				' A failure to create the directory is swallowed here. Writes into the folder
				' would then fail per item later.
				If Not (folderDirectory.Exists) Then
					folderDirectory.Create()
					WriteActivity(wActivity, "Created local folder " & folderDirectory.Name)
				End If
				GC.Collect()
			Catch ex As Exception

			End Try

			Dim bLogMessage As Boolean = False

			Try
				Do

					sw.Reset()
					sw.Start()

					' Only on the first page (no collection yet) of an appointment folder, when
					' forced calendar migration is on, the folder's item list is replaced with an
					' empty one.
					If (oSettings.AlwaysMigrateCalendar) AndAlso FolderState.FolderClass = "IPF.Appointment" AndAlso itemchangeCollection Is Nothing Then
						FolderState.SetItems(New List(Of ItemSynchronisationState))
					End If

					Dim folderHasContent As Boolean = False

					Try
						' Only ids and ItemClass are fetched at first, enough for GetMigrator to
						' pick a migrator before the fuller load below.
						itemchangeCollection = Service.SyncFolderItems(FolderState.ExchangeId, New PropertySet(BasePropertySet.IdOnly, ItemSchema.ItemClass), Nothing, FolderContentSynchronisationResultSetLimit, SyncFolderItemsScope.NormalItems, FolderState.SyncState)

					Catch exServiceResponseCode As ServiceResponseException
						' If the folder no longer exists on the server, the method returns quietly
						' and leaves its state untouched. Any other service error is rethrown.
						If (exServiceResponseCode.ErrorCode = ServiceError.ErrorSyncFolderNotFound) Then
							WriteActivity(wActivity, "Folder name returned from server in a sync, but not found on server.")
							Exit Sub
						End If

						WriteActivity(wActivity, "Error code: " & exServiceResponseCode.ErrorCode)
						Throw
					End Try

					' Process Function
					For Each change As ItemChange In itemchangeCollection
						Try
							Dim oMigrator As ItemMigrator = Nothing
							Dim bResult As Boolean = True

							If change.Item IsNot Nothing Then

								' GetMigrator returns Nothing for item classes it does not handle
								' or that are turned off in settings. Such items are only logged.
								oMigrator = GetMigrator(change.Item, FolderState.CylaTiaId, oSettings)
								If oMigrator Is Nothing Then
									WriteActivity(wActivity, "Item does not have a migration option for " & change.Item.ItemClass)

								End If

								bResult = Not oMigrator Is Nothing

								If bResult Then
									change.Item.Load(oMigrator.LoadPropertySet)
								End If
							Else
								WriteActivity(wActivity, "No item for change. Nothing to migrate.")
							End If

							Dim oItemState As ItemSynchronisationState = Nothing
							' oItemState is Nothing for items not yet migrated, which makes Update
							' and Delete skip them.
							FolderState.Items.TryGetValue(change.ItemId, oItemState)

							bLogMessage = False

							If bResult And (change.Item IsNot Nothing) Then

								' Only non-appointment items set folderHasContent. For example, a
								' page holding only three appointments leaves it False and the
								' item index is not marked dirty.
								If (change.Item.ItemClass = "IPM.Appointment") Then
									If (oSettings.LogCalendarProperties = 1) Then
										WriteActivity(wActivity, "Importing appointment:")
										bLogMessage = True
									End If
								Else
									folderHasContent = True
								End If

								If (oSettings.LogContactProperties = 1) And (change.Item.ItemClass = "IPM.Contact") Then
									WriteActivity(wActivity, "Importing contact:")
									bLogMessage = True
								End If

							End If

							' Each readable property is dumped by reflection. A property whose
							' getter throws is skipped without stopping the others.
							If (bLogMessage) And bResult And (change.Item IsNot Nothing) Then
								Try
									For Each oProp As Reflection.PropertyInfo In change.Item.GetType().GetProperties()
										If oProp.CanRead Then
											Try
												WriteActivity(wActivity, "Property name: " & oProp.Name & " : " & oProp.GetValue(change.Item, Nothing))
											Catch ex As Exception
												'Ignore
											End Try
										Else

										End If
									Next
								Catch ex As Exception
									WriteActivity(wActivity, "Error reading properties: " & ex.Message)
								End Try
							Else

							End If

							' A Delete is handled even when the change has no item or migrator.
							' Create and Update need both.
							If (bResult And change.Item IsNot Nothing And oMigrator IsNot Nothing) Or change.ChangeType = Data.ChangeType.Delete Then
								'A create or update needs the item and its migrator; a delete carries neither
								Select Case change.ChangeType
									Case Data.ChangeType.Create

										' Now, the object is an item, export it
										Dim sItemId As String = oMigrator.CreateItem(change.Item, MailboxOperation.Postoffice, MailboxOperation.Mailbox, FolderState.CylaTiaId)
										If String.IsNullOrEmpty(sItemId) = False Then
											iItemCount += 1
											sizeBytes += change.Item.Size

											' Add the entry into the sync state
											FolderState.AddItem(change.ItemId, sItemId)
										End If

									Case Data.ChangeType.Update
										' Updates for items with no recorded state are dropped.
										If oItemState IsNot Nothing Then
											oMigrator.UpdateItem(change.Item, MailboxOperation.Postoffice, MailboxOperation.Mailbox, FolderState.CylaTiaId, oItemState.CylaTiaId)
										End If

									Case Data.ChangeType.Delete
										'Remove the deleted item
										If oItemState IsNot Nothing Then
											DeleteItem(FolderState.CylaTiaId, oItemState.CylaTiaId)
											'Remove the entry from the sync state cache
											FolderState.RemoveItem(change.ItemId)
										End If
								End Select
							Else

							End If

						Catch ex As Exception
							' A failing item is logged and the loop moves on. Its state is not
							' recorded, so it is not retried unless Exchange reports it again.
							WriteActivity(wActivity, "Failed to import item. Error: " & ex.Message)
						End Try

						If Me.CancellationPending = True Then
							Exit For
						End If
					Next

					If folderHasContent = True Then
						' The flag is set only on this page, so pages of only appointments or
						' deletes leave the index as it is.
						If itemchangeCollection.Count > 0 Then ItemMigrator.MarkItemIndexDirty(folderDirectory)
					End If

					' Check for cancellation before updating the state
					If Not Me.CancellationPending Then
						' The sync state is saved per page, so an interrupted folder resumes from
						' the last completed page.
						FolderState.SyncState = itemchangeCollection.SyncState
						MailboxState.Save()
					End If

					sw.Stop()
					Dim ts As TimeSpan = sw.Elapsed
					' Milliseconds/10 gives hundredths. For example, 1.234 s has Milliseconds 234,
					' so "{3:00}" shows 23 and the text is "00:00:01.23".
					Dim elapsedTime As String = String.Format("{0:00}:{1:00}:{2:00}.{3:00}", ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds / 10)
					' Decimal units are used: 2,500,000 bytes becomes 2.5 MB, and over 2.5 s that
					' is 1.00 MB/s. A zero elapsed time gives Double NaN or Infinity rather than
					' an exception.
					Dim bytesToKBytes As Double = sizeBytes / 1000

					Dim kBytesToMBytes As Double = bytesToKBytes / 1000
					Dim totalSeconds As Double = ts.Hours * 60 * 60 + ts.Minutes * 60 + ts.Seconds + ts.Milliseconds / 1000
					Dim MBytesPerSecond As Double = kBytesToMBytes / totalSeconds

					WriteActivity(wActivity, "Imported " & (iItemCount) & " items, " & Format(kBytesToMBytes, "0.00 MB") & " in " & elapsedTime & ": " & (Format(MBytesPerSecond, "0.00 MB/s")))

					' The counters are reset so each log line reports only its own page.
					iItemCount = 0
					sizeBytes = 0

				Loop While Not Me.CancellationPending AndAlso itemchangeCollection.MoreChangesAvailable

			Catch ex As Exception
				' This handler logs to the event log and rethrows. The outer handler then catches
				' the same exception and logs it a second time.
				Try
					LogActivity("SynchroniseFolderContents::Exception/Failure", ex.ToString())
				Catch oEx2 As Exception
				End Try
				Throw ex
			End Try
		Catch oEx As Exception
			Try
				LogActivity("SynchroniseFolderHierarchy::Exception/Failure", oEx.ToString())
			Catch oEx2 As Exception

			End Try
			Throw oEx
		End Try

	End Sub

	''' <summary>
	''' Email classes are matched by substring, so "IPM.Note.SMIME" or
	''' "IPM.Schedule.Meeting.Request" select the email migrator. Contacts and appointments need an
	''' exact class. Each call returns a new migrator, or Nothing.
	''' </summary>
	Private Function GetMigrator(ByVal Item As Data.Item, _
								 ByVal CylaTiaFolderId As String, _
								 ByVal oSettings As ExchangeWSSettings) As ItemMigrator

		Dim migrator As ItemMigrator = Nothing

		' Find the appropriate migrator
		If (Item.ItemClass.Contains("IPM.Note") _
			Or Item.ItemClass.Contains("IPM.Schedule") _
			Or Item.ItemClass.Contains("IPM.Notification")) And oSettings.MigrateEmails = 1 Then
			' Email item
			migrator = New EmailMessageMigrator()

		ElseIf Item.ItemClass = "IPM.Contact" And oSettings.MigrateContacts = 1 Then
			' Contact item
			migrator = New ContactMigrator()

		ElseIf Item.ItemClass = "IPM.Appointment" And oSettings.MigrateCalendars = 1 Then
			' Appointment item
			migrator = New AppointmentMigrator()
		End If

		Return migrator

	End Function

	''' <summary>
	''' The relative path is split into a parent segment and a leaf name for
	''' MailFolder.CreateFolder. The parent's folder index is then marked dirty so its listing picks
	''' up the new folder.
	''' </summary>
	Private Sub CreateFolder(ByVal RelativePath As String, ByVal FolderClass As String)
		' Create the folder
		Dim folderInfo As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, MailboxOperation.Mailbox, RelativePath)

		Dim sParentFolderPath As String = Protocols.ItemPathDetailsType.GetParentFolderPathSegment(RelativePath)
		CylaTia.Folders.MailFolder.CreateFolder(MailboxOperation.Postoffice, MailboxOperation.Mailbox, "", sParentFolderPath, folderInfo.Name, FolderClass)
		ItemMigrator.MarkFolderIndexDirty(folderInfo.Parent)

	End Sub

	Private Sub UpdateFolder(ByVal RelativePath As String, ByVal NewRelativePath As String)
		' The paths are compared case-insensitively, so a rename that only changes case does not
		' move anything. After a move, both the old and new parents are marked dirty.
		If Not RelativePath.Equals(NewRelativePath, StringComparison.OrdinalIgnoreCase) Then

			' Get the folder info objects
			Dim folderInfo As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, MailboxOperation.Mailbox, RelativePath)
			Dim newFolderInfo As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, MailboxOperation.Mailbox, NewRelativePath)

			folderInfo.MoveTo(newFolderInfo.FullName)
			ItemMigrator.MarkFolderIndexDirty(folderInfo.Parent)
			ItemMigrator.MarkFolderIndexDirty(newFolderInfo.Parent)

		End If
	End Sub

	Private Sub DeleteFolder(ByVal RelativePath As String)
		' Get the folder info object
		Dim folderInfo As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, MailboxOperation.Mailbox, RelativePath)
		' The delete is recursive, removing the folder's items and subfolders before the parent
		' index is marked dirty.
		folderInfo.Delete(True)
		ItemMigrator.MarkFolderIndexDirty(folderInfo.Parent)
	End Sub

	''' <summary>
	''' The item's file is found in the folder's directory by its local id and deleted. The folder
	''' index is not marked dirty here.
	''' </summary>
	Private Sub DeleteItem(ByVal FolderRelativePath As String, ByVal ItemId As String)
		' Get the folder info object
		Dim folderInfo As IO.DirectoryInfo = ItemMigrator.GetFolderDirectoryInfo(MailboxOperation.Postoffice, MailboxOperation.Mailbox, FolderRelativePath)

		' Get the file info object
		Dim fileinfo As IO.FileInfo = folderInfo.GetFile(ItemId)
		fileinfo.Delete()
	End Sub

	''' <summary>
	''' The folder class must match exactly, using the HashSet's default case-sensitive comparer, so
	''' a class such as "IPF.Note.Custom" is not migrated.
	''' </summary>
	Private Function FolderIsMigratable(ByVal Folder As Data.Folder) As Boolean
		Return MigratableFolderClasses.Contains(Folder.FolderClass)
	End Function

	Private _MigratableFolderClasses As HashSet(Of String)
	''' <summary>
	''' The set is built on first access and then reused for the life of the worker.
	''' </summary>
	Private ReadOnly Property MigratableFolderClasses() As HashSet(Of String)
		Get
			If _MigratableFolderClasses Is Nothing Then

				_MigratableFolderClasses = New HashSet(Of String)
				_MigratableFolderClasses.Add("IPF.Note") 'Same as the one below. It is possible that the outlook rule checks on the class for IPF.Note can fallback to this folder class.
				_MigratableFolderClasses.Add("IPF.Imap") 'Usually contains the mail emails
				_MigratableFolderClasses.Add("IPF.Contact")
				_MigratableFolderClasses.Add("IPF.Appointment")
			End If

			Return _MigratableFolderClasses
		End Get
	End Property

	''' <summary>
	''' Certificate callback, used only when self-signed certificates are accepted. A registry
	''' bypass accepts every certificate. Otherwise a clean result is accepted and a name mismatch
	''' is rejected. A chain error is accepted only if every chain status is NoError, or is
	''' UntrustedRoot on a certificate whose subject equals its issuer. For example, a self-signed
	''' certificate with the right name passes, but the same certificate with a wrong name fails.
	''' With no chain status to check, it is accepted.
	''' </summary>
	Public Shared Function ValidateCertificate(ByVal Sender As Object, _
											   ByVal Certificate As Security.Cryptography.X509Certificates.X509Certificate, _
											   ByVal Chain As Security.Cryptography.X509Certificates.X509Chain, _
											   ByVal SslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean

		If CylaTiaRegistry.GetBooleanValue("Migration\ExchangeWS", "Bypass Certificate Validation", False) Then
			Return True
		End If

		If SslPolicyErrors = Net.Security.SslPolicyErrors.None Then Return True
		If SslPolicyErrors And Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch Then Return False

		If SslPolicyErrors And (Not Net.Security.SslPolicyErrors.None) Then
			If Not Chain Is Nothing AndAlso Not Chain.ChainStatus Is Nothing Then
				For Each st As Security.Cryptography.X509Certificates.X509ChainStatus In Chain.ChainStatus
					If (Certificate.Subject = Certificate.Issuer) And (st.Status = System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.UntrustedRoot) Then
						Continue For
					Else
						If st.Status <> System.Security.Cryptography.X509Certificates.X509ChainStatusFlags.NoError Then
							Return False
						End If
					End If
				Next
			End If

			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Items per sync page, 50 by default. The setter clamps to 1–512, so 1000 becomes 512 and 0
	''' becomes 1.
	''' </summary>
	Private _FolderContentSynchronisationResultSetLimit As Integer = 50
	Public Property FolderContentSynchronisationResultSetLimit() As Integer
		Set(ByVal value As Integer)
			_FolderContentSynchronisationResultSetLimit = Math.Max(1, Math.Min(value, 512))
		End Set
		Get
			Return _FolderContentSynchronisationResultSetLimit
		End Get
	End Property


	Private _StrategyConfiguration As ExchangeWSMigrationStrategy
	''' <summary>
	''' Set only by the constructor. MigrateMailbox reads the version, credentials, URL and
	''' certificate options from it.
	''' </summary>
	Private ReadOnly Property StrategyConfiguration() As ExchangeWSMigrationStrategy
		Get
			Return _StrategyConfiguration
		End Get
	End Property

	''' <summary>
	''' Sync state files live in the "EWS" subdirectory of the migration state directory.
	''' </summary>
	Private Shared ReadOnly Property SyncStateStorage() As IO.DirectoryInfo
		Get
			Return MigrationQueue.MigrationStateDirectory.GetSubdirectory("EWS", False)
		End Get
	End Property

	''' <summary>
	''' The operation is passed to the base class, which exposes it as MailboxOperation to every
	''' sync method here.
	''' </summary>
	Public Sub New(ByVal MailboxOperation As MailboxMigrationOperation, _
				   ByVal StrategyConfiguration As ExchangeWSMigrationStrategy)

		MyBase.New(MailboxOperation)
		_StrategyConfiguration = StrategyConfiguration
	End Sub

End Class
