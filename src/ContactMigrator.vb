' Migrates contacts read through the EWS Managed API into CylaTia store items.
' SetStoreItemProperties receives a store item, its id and the source Item; it first flattens the
' Item into a ContactItemType through GetContactProperties, then writes each populated field onto
' the store item as a named PR_ property keyed by that id. Most text fields pass through
' TransferEncoding.EncodeMIMEHeader as UTF-8, while emails, phones, addresses and IM addresses are
' handed to EWSItemContact helpers. Empty or absent source values are skipped rather than written.
Imports Microsoft.Exchange.WebServices.Data
Imports CylaTia.Protocols
Imports CylaTia.Protocols.EWS
Imports PriraTo

Public Class ContactMigrator
    Inherits StoreItemMigrator

    Protected Overrides ReadOnly Property ItemClass() As Long
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The Item must be a Contact at run time: it is passed straight to GetContactProperties, whose
    ''' parameter is Contact, so any other item type fails that implicit conversion before any
    ''' property is written.
    ''' </summary>
    Protected Overrides Sub SetStoreItemProperties(ByVal oStoreItem As CylaTia.StoreItem, ByVal CylaTiaId As String, ByVal Item As Item)
        Dim oContactProperties As ContactItemType = GetContactProperties(Item)
        ' The store item's own id is recorded first as ME_ITEM_ID, so it is present even when
        ' every contact field below is empty.
        oStoreItem.SetProperty(CylaTiaId, "ME_ITEM_ID", CylaTiaId, -1)

        ' Each text field follows the same pattern: skipped when Nothing or empty, otherwise
        ' MIME-header encoded as UTF-8 before storing, so the stored value is the encoded form
        ' rather than the raw string.
        If Not String.IsNullOrEmpty(oContactProperties.GivenName) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_GIVEN_NAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.GivenName, "UTF-8", False, False), -1)
        End If

        ' Sensitivity is written unconditionally and unencoded; when the source value matched none
        ' of the four cases in GetContactProperties, it holds the type's default.
        oStoreItem.SetProperty(CylaTiaId, "PR_SENSITIVITY", oContactProperties.Sensitivity, -1)

        If Not String.IsNullOrEmpty(oContactProperties.MiddleName) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_MIDDLE_NAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.MiddleName, "UTF-8", False, False), -1)
        End If

        If Not String.IsNullOrEmpty(oContactProperties.Surname) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_SURNAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.Surname, "UTF-8", False, False), -1)
        End If

        If Not String.IsNullOrEmpty(oContactProperties.DisplayName) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_DISPLAY_NAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.DisplayName, "UTF-8", False, False), -1)
        End If

        ' The guard allows a ContactItemType without a CompleteName; GetContactProperties always
        ' creates one, so on this path only an empty Title skips the prefix.
        If oContactProperties.CompleteName Is Nothing = False AndAlso Not String.IsNullOrEmpty(oContactProperties.CompleteName.Title) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_DISPLAY_NAME_PREFIX", TransferEncoding.EncodeMIMEHeader(oContactProperties.CompleteName.Title, "UTF-8", False, False), -1)
        End If

        If Not String.IsNullOrEmpty(oContactProperties.Nickname) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_NICKNAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.Nickname, "UTF-8", False, False), -1)
        End If

        ' The email array from GetContactProperties holds only addresses that passed validation
        ' and may have zero entries.
        EWSItemContact.SetEmailAddresses(oStoreItem, CylaTiaId, oContactProperties.EmailAddresses, False)

        If oContactProperties.Photo Is Nothing = False Then
            ' InsertLineBreaks splits the Base64 text into lines of 76 characters separated by
            ' CRLF.
            Dim sData As String = Convert.ToBase64String(oContactProperties.Photo, Base64FormattingOptions.InsertLineBreaks)
            ' We need a leading space on the first line, and on every new line, therefore we add a blank line manually at the start
            sData = vbCrLf & " " & Replace(sData, vbCrLf, vbCrLf & " ") & vbCrLf
            ' Example: a photo whose Base64 text is the two lines AAAA and BBBB is stored as CRLF,
            ' space, AAAA, CRLF, space, BBBB, CRLF, so every data line starts with a space.
            oStoreItem.SetProperty(CylaTiaId, "PR_ATTACHMENT_CONTACTPHOTO", sData, -1)
        End If

        ' PhoneNumbers stays unset when the source contact had no phone collection; the helper
        ' receives whatever the converter produced.
        EWSItemContact.SetPhoneNumbers(oStoreItem, CylaTiaId, oContactProperties.PhoneNumbers, False)

        If Not String.IsNullOrEmpty(oContactProperties.CompanyName) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_COMPANY_NAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.CompanyName, "UTF-8", False, False), -1)
        End If
        If Not String.IsNullOrEmpty(oContactProperties.Department) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_DEPARTMENT_NAME", TransferEncoding.EncodeMIMEHeader(oContactProperties.Department, "UTF-8", False, False), -1)
        End If
        ' Notes come from the contact Body and, unlike the other text fields, are stored without
        ' MIME-header encoding under the Unicode note property.
        If Not String.IsNullOrEmpty(oContactProperties.Notes) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_NOTE_UNICODE", oContactProperties.Notes, -1)
        End If
        ' PhysicalAddresses
        If (oContactProperties.PhysicalAddresses Is Nothing = False AndAlso oContactProperties.PhysicalAddresses.Count > 0) Then
            ' The same array is passed five times with different target keys; SetPhysicalAddress
            ' decides which entry, if any, each target takes, including the two fax targets.
            EWSItemContact.SetPhysicalAddress(oStoreItem, CylaTiaId, oContactProperties.PhysicalAddresses, DictionaryURIType.PhysicalAddressBusinessStreet, False)
            EWSItemContact.SetPhysicalAddress(oStoreItem, CylaTiaId, oContactProperties.PhysicalAddresses, DictionaryURIType.PhysicalAddressBusinessFax, False)
            EWSItemContact.SetPhysicalAddress(oStoreItem, CylaTiaId, oContactProperties.PhysicalAddresses, DictionaryURIType.PhysicalAddressHomeStreet, False)
            EWSItemContact.SetPhysicalAddress(oStoreItem, CylaTiaId, oContactProperties.PhysicalAddresses, DictionaryURIType.PhysicalAddressOtherStreet, False)
            EWSItemContact.SetPhysicalAddress(oStoreItem, CylaTiaId, oContactProperties.PhysicalAddresses, DictionaryURIType.PhysicalAddressFax, False)
        End If

        If Not String.IsNullOrEmpty(oContactProperties.AssistantName) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_ASSISTANT", TransferEncoding.EncodeMIMEHeader(oContactProperties.AssistantName, "UTF-8", False, False), -1)
        End If

        If Not String.IsNullOrEmpty(oContactProperties.BusinessHomePage) Then
            oStoreItem.SetProperty(CylaTiaId, "PR_BUSINESS_HOME_PAGE", TransferEncoding.EncodeMIMEHeader(oContactProperties.BusinessHomePage, "UTF-8", False, False), -1)
        End If

        ' ImAddresses holds at most the single ImAddress1 entry and stays unset when the source
        ' had none.
        EWSItemContact.SetIMAddresses(oStoreItem, CylaTiaId, oContactProperties.ImAddresses, False)

        ' Birthday is compared against Nothing, the type's default value; GetContactProperties
        ' leaves it there when reading the source birthday fails, so such contacts get no
        ' PR_BIRTHDAY.
        If oContactProperties.Birthday <> Nothing Then
            oStoreItem.SetProperty(CylaTiaId, "PR_BIRTHDAY", oContactProperties.Birthday, -1)
        End If

    End Sub

    ''' <summary>
    ''' Copies scalar fields directly and rebuilds each keyed collection as an array of dictionary
    ''' entries. Address, phone and IM arrays are assigned only when the source collection exists,
    ''' but the email array is always assigned, possibly with zero entries.
    ''' </summary>
    Private Function GetContactProperties(ByVal Contact As Microsoft.Exchange.WebServices.Data.Contact) As ContactItemType
        Dim oContactProperties As New ContactItemType
        oContactProperties.DisplayName = Contact.DisplayName
        oContactProperties.MiddleName = Contact.MiddleName
        oContactProperties.Surname = Contact.Surname
        oContactProperties.Nickname = Contact.NickName
        ' Only the title is carried over from CompleteName; the other name parts come from the
        ' separate Contact properties.
        oContactProperties.CompleteName = New CompleteNameType() With {.Title = Contact.CompleteName.Title}
        ' Email Addresses
        Dim oEmailAddresses As New List(Of EmailAddressDictionaryEntryType)
        Dim oExchangeAddress As EmailAddressDictionaryEntryType
        ' Each of the three email slots is built the same way: marked as an SMTP mailbox, named
        ' from the contact display name plus the address, and kept only if IsValidEmailAddress
        ' accepts it. An invalid EmailAddress2 is therefore dropped while EmailAddress1 and
        ' EmailAddress3 still go through, in slot order.
        If (Contact.EmailAddresses.Contains(EmailAddressKey.EmailAddress1)) Then
            oExchangeAddress = New EmailAddressDictionaryEntryType()
            oExchangeAddress.MailboxTypeSpecified = True
            oExchangeAddress.MailboxType = MailboxTypeType.Mailbox
            oExchangeAddress.Key = EmailAddressKeyType.EmailAddress1
            oExchangeAddress.RoutingType = "SMTP"
            oExchangeAddress.Value = Contact.EmailAddresses(EmailAddressKey.EmailAddress1).Address
            oExchangeAddress.Name = EWSItemContact.GetEmailDisplayName(Contact.DisplayName, oExchangeAddress.Value)
            If EWSUtility.IsValidEmailAddress(oExchangeAddress.Value) Then
                oEmailAddresses.Add(oExchangeAddress)
            End If
        End If

        Dim oExchangeAddress2 As EmailAddressDictionaryEntryType
        If (Contact.EmailAddresses.Contains(EmailAddressKey.EmailAddress2)) Then
            oExchangeAddress2 = New EmailAddressDictionaryEntryType()
            oExchangeAddress2.Key = EmailAddressKeyType.EmailAddress2
            oExchangeAddress2.MailboxTypeSpecified = True
            oExchangeAddress2.MailboxType = MailboxTypeType.Mailbox
            oExchangeAddress2.RoutingType = "SMTP"
            oExchangeAddress2.Value = Contact.EmailAddresses(EmailAddressKey.EmailAddress2).Address
            oExchangeAddress2.Name = EWSItemContact.GetEmailDisplayName(Contact.DisplayName, oExchangeAddress2.Value)
            If EWSUtility.IsValidEmailAddress(oExchangeAddress2.Value) Then
                oEmailAddresses.Add(oExchangeAddress2)
            End If
        End If

        Dim oExchangeAddress3 As EmailAddressDictionaryEntryType
        If (Contact.EmailAddresses.Contains(EmailAddressKey.EmailAddress3)) Then
            oExchangeAddress3 = New EmailAddressDictionaryEntryType()
            oExchangeAddress3.Key = EmailAddressKeyType.EmailAddress3
            oExchangeAddress3.MailboxType = MailboxTypeType.Mailbox
            oExchangeAddress3.MailboxTypeSpecified = True
            oExchangeAddress3.RoutingType = "SMTP"
            oExchangeAddress3.Value = Contact.EmailAddresses(EmailAddressKey.EmailAddress3).Address
            oExchangeAddress3.Name = EWSItemContact.GetEmailDisplayName(Contact.DisplayName, oExchangeAddress3.Value)
            If EWSUtility.IsValidEmailAddress(oExchangeAddress3.Value) Then
                oEmailAddresses.Add(oExchangeAddress3)
            End If
        End If

        ' ToArray on an empty list gives a zero-length array, not Nothing.
        oContactProperties.EmailAddresses = oEmailAddresses.ToArray


        oContactProperties.CompanyName = Contact.CompanyName
        oContactProperties.Department = Contact.Department
        ' The contact Body becomes the notes that SetStoreItemProperties stores unencoded.
        oContactProperties.Notes = Contact.Body
        ' PhysicalAddresses
        Dim oPhysicalAddresses As New List(Of PhysicalAddressDictionaryEntryType)

        ' A missing address collection leaves PhysicalAddresses unassigned, which
        ' SetStoreItemProperties treats the same as an empty one.
        If Contact.PhysicalAddresses Is Nothing = False Then

            Dim oPhysicalAddress1 As PhysicalAddressDictionaryEntryType
            ' Home, Business and Other are each copied field by field and added only when
            ' PhysicalAddressIsPopulated accepts them, keeping that order in the array.
            If (Contact.PhysicalAddresses.Contains(PhysicalAddressKey.Home)) Then
                oPhysicalAddress1 = New PhysicalAddressDictionaryEntryType()
                oPhysicalAddress1.Key = PhysicalAddressKeyType.Home
                oPhysicalAddress1.Street = Contact.PhysicalAddresses(PhysicalAddressKey.Home).Street
                oPhysicalAddress1.City = Contact.PhysicalAddresses(PhysicalAddressKey.Home).City
                oPhysicalAddress1.CountryOrRegion = Contact.PhysicalAddresses(PhysicalAddressKey.Home).CountryOrRegion
                oPhysicalAddress1.State = Contact.PhysicalAddresses(PhysicalAddressKey.Home).State
                oPhysicalAddress1.PostalCode = Contact.PhysicalAddresses(PhysicalAddressKey.Home).PostalCode
                If EWSItemContact.PhysicalAddressIsPopulated(oPhysicalAddress1) Then
                    oPhysicalAddresses.Add(oPhysicalAddress1)
                End If
            End If

            Dim oPhysicalAddress2 As PhysicalAddressDictionaryEntryType
            If (Contact.PhysicalAddresses.Contains(PhysicalAddressKey.Business)) Then
                oPhysicalAddress2 = New PhysicalAddressDictionaryEntryType()
                oPhysicalAddress2.Key = PhysicalAddressKeyType.Business
                oPhysicalAddress2.Street = Contact.PhysicalAddresses(PhysicalAddressKey.Business).Street
                oPhysicalAddress2.City = Contact.PhysicalAddresses(PhysicalAddressKey.Business).City
                oPhysicalAddress2.CountryOrRegion = Contact.PhysicalAddresses(PhysicalAddressKey.Business).CountryOrRegion
                oPhysicalAddress2.State = Contact.PhysicalAddresses(PhysicalAddressKey.Business).State
                oPhysicalAddress2.PostalCode = Contact.PhysicalAddresses(PhysicalAddressKey.Business).PostalCode
                If EWSItemContact.PhysicalAddressIsPopulated(oPhysicalAddress2) Then
                    oPhysicalAddresses.Add(oPhysicalAddress2)
                End If
            End If

            Dim oPhysicalAddress3 As PhysicalAddressDictionaryEntryType
            If (Contact.PhysicalAddresses.Contains(PhysicalAddressKey.Other)) Then
                oPhysicalAddress3 = New PhysicalAddressDictionaryEntryType()
                oPhysicalAddress3.Key = PhysicalAddressKeyType.Other
                oPhysicalAddress3.Street = Contact.PhysicalAddresses(PhysicalAddressKey.Other).Street
                oPhysicalAddress3.City = Contact.PhysicalAddresses(PhysicalAddressKey.Other).City
                oPhysicalAddress3.CountryOrRegion = Contact.PhysicalAddresses(PhysicalAddressKey.Other).CountryOrRegion
                oPhysicalAddress3.State = Contact.PhysicalAddresses(PhysicalAddressKey.Other).State
                oPhysicalAddress3.PostalCode = Contact.PhysicalAddresses(PhysicalAddressKey.Other).PostalCode
                If EWSItemContact.PhysicalAddressIsPopulated(oPhysicalAddress3) Then
                    oPhysicalAddresses.Add(oPhysicalAddress3)
                End If
            End If
            oContactProperties.PhysicalAddresses = oPhysicalAddresses.ToArray
        End If
        oContactProperties.AssistantName = Contact.AssistantName
        oContactProperties.BusinessHomePage = Contact.BusinessHomePage
        ' Five phone kinds are checked in a fixed order; AddPhoneNumber decides whether each value
        ' is appended to the list.
        If Contact.PhoneNumbers Is Nothing = False Then
            Dim oPhoneNumbers As New List(Of PhoneNumberDictionaryEntryType)
            If (Contact.PhoneNumbers.Contains(PhoneNumberKey.BusinessPhone)) Then
                EWSItemContact.AddPhoneNumber(oPhoneNumbers, PhoneNumberKeyType.BusinessPhone, Contact.PhoneNumbers(PhoneNumberKey.BusinessPhone))
            End If
            If (Contact.PhoneNumbers.Contains(PhoneNumberKey.HomePhone)) Then
                EWSItemContact.AddPhoneNumber(oPhoneNumbers, PhoneNumberKeyType.HomePhone, Contact.PhoneNumbers(PhoneNumberKey.HomePhone))
            End If
            If (Contact.PhoneNumbers.Contains(PhoneNumberKey.MobilePhone)) Then
                EWSItemContact.AddPhoneNumber(oPhoneNumbers, PhoneNumberKeyType.MobilePhone, Contact.PhoneNumbers(PhoneNumberKey.MobilePhone))
            End If
            If (Contact.PhoneNumbers.Contains(PhoneNumberKey.BusinessFax)) Then
                EWSItemContact.AddPhoneNumber(oPhoneNumbers, PhoneNumberKeyType.BusinessFax, Contact.PhoneNumbers(PhoneNumberKey.BusinessFax))
            End If
            If (Contact.PhoneNumbers.Contains(PhoneNumberKey.Pager)) Then
                EWSItemContact.AddPhoneNumber(oPhoneNumbers, PhoneNumberKeyType.Pager, Contact.PhoneNumbers(PhoneNumberKey.Pager))
            End If

            oContactProperties.PhoneNumbers = oPhoneNumbers.ToArray
        End If

        ' Only the first IM slot is read; ImAddress2 and ImAddress3 are not copied.
        If (Contact.ImAddresses Is Nothing = False AndAlso Contact.ImAddresses.Contains(ImAddressKey.ImAddress1)) Then
            Dim oImAddresses As New List(Of ImAddressDictionaryEntryType)
            Dim oImAddress As New ImAddressDictionaryEntryType
            oImAddress.Key = ImAddressKeyType.ImAddress1
            oImAddress.Value = Contact.ImAddresses(ImAddressKey.ImAddress1)
            oImAddresses.Add(oImAddress)
            oContactProperties.ImAddresses = oImAddresses.ToArray()
        End If

        ' Any exception while reading or converting the birthday resets it to Nothing, so the
        ' contact still migrates without one.
        Try
            oContactProperties.Birthday = Contact.Birthday
        Catch ex As Exception
            oContactProperties.Birthday = Nothing
        End Try

        ' GivenName is copied here, after the collections, but SetStoreItemProperties writes it
        ' before the other names.
        oContactProperties.GivenName = Contact.GivenName

        ' Sensitivity
        Select Case Contact.Sensitivity
            ' A sensitivity outside these four values leaves the field at its default.
            Case Sensitivity.Normal : oContactProperties.Sensitivity = SensitivityChoicesType.Normal
            Case Sensitivity.Personal : oContactProperties.Sensitivity = SensitivityChoicesType.Personal
            Case Sensitivity.Private : oContactProperties.Sensitivity = SensitivityChoicesType.Private
            Case Sensitivity.Confidential : oContactProperties.Sensitivity = SensitivityChoicesType.Confidential
        End Select
        ' Any failure while locating or loading the photo is swallowed, leaving Photo as Nothing
        ' so SetStoreItemProperties skips it.
        Try

            ' Photo
            If Contact.HasPicture AndAlso Contact.Attachments Is Nothing = False Then
                Dim oFileAttachment As FileAttachment
                ' Attachments are scanned by index and the first FileAttachment flagged
                ' IsContactPhoto wins; Exit For stops the scan once its bytes are copied.
                For iFileCount As Integer = 0 To Contact.Attachments.Count - 1
                    oFileAttachment = TryCast(Contact.Attachments(iFileCount), FileAttachment)
                    If oFileAttachment IsNot Nothing AndAlso oFileAttachment.IsContactPhoto Then
                        Dim oMemoryStream As New System.IO.MemoryStream
                        ' Load writes the attachment content into the stream, leaving its position
                        ' at the end.
                        oFileAttachment.Load(oMemoryStream)
                        ' The array is sized from the stream length, so it matches the loaded
                        ' content exactly.
                        Dim bytBody As Byte() = New Byte(CType(oMemoryStream.Length, Integer) - 1) {}
                        ' Rewinding is needed before Read; without it Read starts at the end,
                        ' returns no bytes and leaves the new array all zeros.
                        oMemoryStream.Seek(0, System.IO.SeekOrigin.Begin)
                        oMemoryStream.Read(bytBody, 0, CType(oMemoryStream.Length, Integer))
                        oContactProperties.Photo = bytBody
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            'Not available, continue without Photo
        End Try

        ' Fields never assigned above, such as PhoneNumbers or Photo, stay at their defaults,
        ' which the checks in SetStoreItemProperties rely on.
        Return oContactProperties
    End Function

End Class
