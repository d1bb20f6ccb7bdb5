' Copies marriage licenses from an OLE DB source into a SQL Server destination, one joined source
' row per license. Each row's columns are trimmed into lists of DirtyFieldData, passed through
' MarriageLicenseTextCleaner or MarriagePartyTextCleaner, mapped onto ConversionStorage domain
' objects and saved through ConversionStorage.DataController. The order is fixed: the license is
' stored first and its identity read back, then the bride and the groom are each stored and their
' identities read back, and only after each store are the rows that point at it inserted (parents,
' witnesses, official). One destination command is reused for every direct insert and identity
' read, so its parameters are cleared after each statement.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks every joined source row and, for each one, writes one license, two parties (bride with
    ''' type 2, groom with type 1), their parents, up to two witnesses and at most one official row.
    ''' Both connections must already be open, because ExecuteReader and ExecuteScalar are called on
    ''' them directly and nothing here opens them. Lookup helpers (GetDocID, GetStateID,
    ''' GetEndReasonID, GetRaceID) take conDest, while the domain objects are saved through the
    ''' ConversionStorage data controllers.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        ' cmdSrc holds the main reader query for the whole loop.
        Dim cmdSrc = New OleDb.OleDbCommand
        ' cmdCheck runs the per-record parent queries against the same source connection, so the
        ' main reader's command text is never replaced while the reader is in use.
        Dim cmdCheck = New OleDb.OleDbCommand
        ' cmdDest is shared by every destination statement in the loop: identity reads,
        ' lookup-table inserts, parent, witness and official inserts. Each statement assigns
        ' CommandText, adds its parameters, executes and clears them again.
        Dim cmdDest = New SqlClient.SqlCommand
        ' One adapter is reused for all four parent queries per record; its SelectCommand is
        ' reassigned to cmdCheck before each Fill after the command text changes.
        Dim daSrc = New OleDb.OleDbDataAdapter
        Dim dr As OleDb.OleDbDataReader
        Dim tblParties = New DataTable

        Dim sql As String

        cmdSrc.Connection = conSrc
        cmdCheck.Connection = conSrc
        cmdDest.Connection = conDest

        ' These tables are recreated for every record before filling, because DataAdapter.Fill
        ' appends rows to an existing table and reusing one would carry over parents from earlier
        ' records.
        Dim groomFathersTable As DataTable
        Dim groomMothersTable As DataTable
        Dim brideFathersTable As DataTable
        Dim brideMothersTable As DataTable
        Dim row As DataRow

        ' The LEFT JOINs keep every VS_Marriage_Custom row even when VS_Marriage or DOC has no
        ' matching doc_no; the joined columns then come back as DBNull and the IsDBNull checks
        ' below leave the matching variables empty.
        sql = "SELECT VS_Marriage_Custom.*, VS_Marriage.ApplDate, VS_Marriage.IssueDate, VS_Marriage.ExpireDate, " _
        & "VS_Marriage.EffectDate, user_doc_no, recorded_date FROM VS_Marriage_Custom LEFT JOIN VS_Marriage ON " _
        & "VS_Marriage_Custom.doc_no = VS_Marriage.doc_no LEFT JOIN DOC ON VS_Marriage_Custom.doc_no = DOC.doc_no"
        cmdSrc.CommandText = sql
        ' The reader stays open for the whole loop and is closed only after the last row.
        dr = cmdSrc.ExecuteReader
        ' Each pass converts one license and all of its dependent rows; nothing carries over
        ' between passes except the shared commands and adapter.
        While dr.Read

            ' output each record as a dirty collection of field data - then clean them using the appropriate cleaner
            Dim dirtyLicenseFields = New List(Of DirtyFieldData)
            Dim cleanLicense As CleanedUpMarriageLicense

            Dim dirtyPartyFields As List(Of DirtyFieldData)
            Dim cleanParty As CleanedUpMarriageParty

            ' Appending "" turns a DBNull doc_no into an empty string, which Val reads as 0; Val
            ' also takes only the leading digits, so "123A" gives 123. This number keys the parent
            ' lookups below.
            Dim docNumber As Integer = Val(dr("doc_no") & "")

            Dim parties As List(Of ConversionStorage.Domain.MarriageParty)
            Dim party As ConversionStorage.Domain.MarriageParty

            Dim licenses As List(Of ConversionStorage.Domain.MarriageLicense)
            Dim license As ConversionStorage.Domain.MarriageLicense

            Dim applDate As String
            Dim effDate As String
            Dim witness1 As String
            Dim witness2 As String
            Dim issueDate As String
            Dim partyZip As String
            Dim filingDate As String
            Dim ceremony_type As String
            Dim birthCity As String
            Dim state As String
            Dim county As String
            Dim race As String
            ' Reset to 0 before each party read, then incremented, so a missing or non-numeric
            ' count still yields 1.
            Dim marriageNumber As Integer = 0

            Dim fatherFirst As String
            Dim fatherMiddle As String
            Dim fatherLast As String
            Dim motherFirst As String
            Dim motherMiddle As String
            Dim motherLast As String

            Dim ceremony_county As String
            Dim ceremony_city As String
            Dim post_res_street As String
            Dim post_res_city As String

            Dim docNum As String

            Dim licenseId As Integer
            Dim partyId As Integer

            ' ==== DOCUMENT NUMBER ====================================

            docNum = ""
            ' Each text field follows the same pattern: start empty, then take the trimmed column
            ' value only when it is not DBNull. Converting DBNull to String in VB throws, so the
            ' IsDBNull test is what keeps null columns from stopping the run.
            If Not String.IsNullOrEmpty("user_doc_no") Then
                If Not IsDBNull(dr("user_doc_no")) Then
                    docNum = Trim(dr("user_doc_no"))
                End If
            End If

            ' ==== Application date ===================================

            applDate = ""
            ' Dates are carried as raw trimmed text here; they are tagged with
            ' ConvertedDataType.Date further down so the cleaner receives them as dates to handle.
            If Not String.IsNullOrEmpty("ApplDate") Then
                If Not IsDBNull(dr("ApplDate")) Then
                    applDate = Trim(dr("ApplDate"))
                End If
            End If

            ' ============== MARRIAGE DATE ( EffectDate )=======================

            effDate = ""
            ' EffectDate is the source column mapped to the license's MarriageDate field below.
            If Not String.IsNullOrEmpty("EffectDate") Then
                If Not IsDBNull(dr("EffectDate")) Then
                    effDate = Trim(dr("EffectDate"))
                End If
            End If

            ' ==== Issue Date =========================================

            issueDate = ""
            If Not String.IsNullOrEmpty("IssueDate") Then
                If Not IsDBNull(dr("IssueDate")) Then
                    issueDate = Trim(dr("IssueDate"))
                End If
            End If

            ' ==== recorded date =====================================

            filingDate = ""
            ' recorded_date comes from the DOC join and becomes the RecordedDate field.
            If Not String.IsNullOrEmpty("recorded_date") Then
                If Not IsDBNull(dr("recorded_date")) Then
                    filingDate = Trim(dr("recorded_date"))
                End If
            End If


            ' ======Religious or Civil =================================

            ceremony_type = ""
            ' Source column names contain spaces, colons and parentheses and must match the source
            ' schema exactly, since the reader looks them up by name.
            If Not String.IsNullOrEmpty("Ceremony: Type (Religious or Civil)") Then
                If Not IsDBNull(dr("Ceremony: Type (Religious or Civil)")) Then
                    ceremony_type = Trim(dr("Ceremony: Type (Religious or Civil)"))
                End If
            End If

            ' ======== Relationship =============================
            Dim relationship As String

            relationship = ""
            If Not String.IsNullOrEmpty("Relationship") Then
                If Not IsDBNull(dr("Relationship")) Then
                    relationship = Trim(dr("Relationship"))
                End If
            End If
            ' "NONE" is treated the same as a missing value, so both reach the cleaner as an empty
            ' string; the comparison is case-sensitive, so "none" or "None" is passed through
            ' unchanged.
            If (String.IsNullOrEmpty(relationship)) Or relationship = "NONE" Then
                relationship = ""
            End If

            ' ======= Ceremony COUNTY ==================================

            ceremony_county = ""
            If Not String.IsNullOrEmpty("Ceremony: County") Then
                If Not IsDBNull(dr("Ceremony: County")) Then
                    ceremony_county = Trim(dr("Ceremony: County"))
                End If
            End If

            ' ======== Ceremony PLACE ==========================================

            ceremony_city = ""
            If Not String.IsNullOrEmpty("Ceremony: City, Village, or Town") Then
                If Not IsDBNull(dr("Ceremony: City, Village, or Town")) Then
                    ceremony_city = Trim(dr("Ceremony: City, Village, or Town"))
                End If
            End If


            ' ======= Post Marriage Street Address ====================

            post_res_street = ""
            If Not String.IsNullOrEmpty("Post Marriage: Street Address") Then
                If Not IsDBNull(dr("Post Marriage: Street Address")) Then
                    post_res_street = Trim(dr("Post Marriage: Street Address"))
                End If
            End If

            ' ======== Post Marriage City =========================

            post_res_city = ""
            If Not String.IsNullOrEmpty("Post Marriage: City") Then
                If Not IsDBNull(dr("Post Marriage: City")) Then
                    post_res_city = Trim(dr("Post Marriage: City"))
                End If
            End If

            ' ===== Post Marriage State ===========================

            state = ""
            ' The state text is cleaned as a string here and only turned into an ID later by
            ' GetStateID when the license object is built.
            If Not String.IsNullOrEmpty("Post Marriage: State") Then
                If Not IsDBNull(dr("Post Marriage: State")) Then
                    state = Trim(dr("Post Marriage: State"))
                End If
            End If

            ' ======== Post Marriage Zipcode =====================

            partyZip = ""
            If Not String.IsNullOrEmpty("Post Marriage: Zipcode") Then
                If Not IsDBNull(dr("Post Marriage: Zipcode")) Then
                    partyZip = Trim(dr("Post Marriage: Zipcode"))
                End If
            End If

            ' Shows progress per record; docNum is empty when user_doc_no is DBNull, so the
            ' message can end with no number.
            UpdateStatus("Converting marriage license " & docNum, False)

            ' add the fields to the dirty collection, and clean them up
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "DocNumber", .SingleValue = docNum})
            ' Date fields are handed over as text, possibly empty when the column was DBNull or
            ' unmatched by the join.
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "ApplicationDate", .SingleValue = applDate})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "MarriageDate", .SingleValue = effDate})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "IssueDate", .SingleValue = issueDate})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "RecordedDate", .SingleValue = filingDate})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "CeremonyType", .SingleValue = ceremony_type})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "HowRelated", .SingleValue = relationship})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "CeremonyCounty", .SingleValue = ceremony_county})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "CeremonyCity", .SingleValue = ceremony_city})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceStreet", .SingleValue = post_res_street})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceCity", .SingleValue = post_res_city})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceState", .SingleValue = state})
            dirtyLicenseFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceZip", .SingleValue = partyZip})

            ' The cleaned license also supplies IssuedByCounty, CeremonyState and
            ' AreApplicantsRelated, which are read below although no dirty field by those names is
            ' added, so their values come from the cleaner's own result.
            cleanLicense = MarriageLicenseTextCleaner.Clean(dirtyLicenseFields)

            ' store the license and save in the db
            licenses = New List(Of ConversionStorage.Domain.MarriageLicense)
            ' DocID is looked up in the destination by the cleaned license number and
            ' ResidenceState is replaced by its destination ID through GetStateID; fields with no
            ' source column are filled with 0 or String.Empty so the stored record has no unset
            ' members.
            license = New ConversionStorage.Domain.MarriageLicense With {
               .DocID = GetDocID(conDest, cleanLicense.LicenseNumber),
               .ReceiptID = 0,
                   .LicenseNumber = cleanLicense.LicenseNumber,
                   .IssuedBy = 0,
                   .ApplicationDate = cleanLicense.ApplicationDate,
                   .IssuedByCounty = cleanLicense.IssuedByCounty,
                   .CeremonyCounty = cleanLicense.CeremonyCounty,
                   .CeremonyType = cleanLicense.CeremonyType,
                   .RecordedDocID = 0,
                   .AreApplicantsRelated = cleanLicense.AreApplicantsRelated,
                   .HowRelated = cleanLicense.HowRelated,
                   .IssuedByTitle = String.Empty,
                   .MarriageLocation = String.Empty,
                   .CeremonyCity = cleanLicense.CeremonyCity,
                   .CeremonyState = cleanLicense.CeremonyState,
                   .RecordeByTitle = String.Empty,
                    .MarriageDate = cleanLicense.MarriageDate,
                   .ResidenceStreet = cleanLicense.ResidenceStreet,
                   .ResidenceCity = cleanLicense.ResidenceCity,
                   .ResidenceState = GetStateID(conDest, cleanLicense.ResidenceState),
                   .ResidenceZip = cleanLicense.ResidenceZip,
                   .RecordedDate = cleanLicense.RecordedDate
            }

            ' StoreLicenses takes a list, so each license is wrapped in a fresh one-element list.
            licenses.Add(license)

            ' The license must be stored before the identity read below, since every party and
            ' witness row of this record is linked to the ID it receives.
            ConversionStorage.DataController.MarriageLicense.StoreLicenses(licenses)

            ' get the ident value of the license that was saved
            sql = "SELECT IDENT_CURRENT('MarriageLicenses')"
            ' IDENT_CURRENT returns the last identity value generated for MarriageLicenses, read
            ' right after the store so it matches the license just saved in this pass.
            cmdDest.CommandText = sql
            ' Appending "" makes a null scalar an empty string, which Val turns into 0 rather than
            ' throwing.
            licenseId = Val(cmdDest.ExecuteScalar & "")


            ' CONVERT THE BRIDE ====================================================================================

            ' convert the bride
            dirtyPartyFields = New List(Of DirtyFieldData)

            ' bride
            ' residence county


            county = ""
            ' Bride fields are read from columns prefixed "Bride:" and collected into their own
            ' dirty list, separate from the license list above.
            If Not String.IsNullOrEmpty("Bride: Residence County") Then
                If Not IsDBNull(dr("Bride: Residence County")) Then
                    county = Trim(dr("Bride: Residence County"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceCounty", .SingleValue = county})

            ' bride
            ' birth city

            birthCity = ""
            ' The birth city is passed under the field name BirthPlace, which the party object
            ' reads back as cleanParty.BirthPlace.
            If Not String.IsNullOrEmpty("Bride: Birth City") Then
                If Not IsDBNull(dr("Bride: Birth City")) Then
                    birthCity = Trim(dr("Bride: Birth City"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "BirthPlace", .SingleValue = birthCity})

            ' bride
            ' race

            race = ""
            ' Race text is cleaned here and later turned into a MarriageRaces ID, inserting a new
            ' race row when none matches.
            If Not String.IsNullOrEmpty("Bride: Race") Then
                If Not IsDBNull(dr("Bride: Race")) Then
                    race = Trim(dr("Bride: Race"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "Race", .SingleValue = race})

            ' bride
            ' number of previous marriage
            marriageNumber = 0
            If Not String.IsNullOrEmpty("Bride: Number of Previous Marriages (1,2,3,...)") Then
                If Not IsDBNull(dr("Bride: Number of Previous Marriages (1,2,3,...)")) Then
                    ' Val reads the leading number of the text, so "2" gives 2 and text with no
                    ' leading digits gives 0.
                    marriageNumber = Val(dr("Bride: Number of Previous Marriages (1,2,3,...)") & "")
                End If
            End If

            ' The stored count includes this marriage: 0 previous marriages becomes 1, 2 previous
            ' becomes 3, and a DBNull column also ends as 1.
            marriageNumber = marriageNumber + 1

            ' The count goes in as an Integer under ConvertedDataType.Numeric, unlike the other
            ' fields which are text.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "MarriageCount", .SingleValue = marriageNumber})


            ' bride
            ' Last marriage END (MM/(mm/dd?)/YYYY
            Dim prev_marriage_end As String = ""
            If Not String.IsNullOrEmpty("Bride: Last Marriage: End Date (MM/DD/YYYY)") Then
                If Not IsDBNull(dr("Bride: Last Marriage: End Date (MM/DD/YYYY)")) Then
                    prev_marriage_end = Trim(dr("Bride: Last Marriage: End Date (MM/DD/YYYY)"))
                End If
            End If
            ' The end date of the previous marriage is passed as text tagged Date, empty when the
            ' column is DBNull.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "DateEnded", .SingleValue = prev_marriage_end})

            ' bride
            ' death, dissolution or invalidity
            Dim reason_end_last_marriage As String = ""
            If Not String.IsNullOrEmpty("Bride: Last Marriage: Death, Dissolution or Invalidity") Then
                If Not IsDBNull(dr("Bride: Last Marriage: Death, Dissolution or Invalidity")) Then
                    reason_end_last_marriage = Trim(dr("Bride: Last Marriage: Death, Dissolution or Invalidity"))
                End If
            End If
            ' This text is cleaned into PreviousEndReason, which is then resolved to a
            ' MarriageEndReasons ID.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "EndReason", .SingleValue = reason_end_last_marriage})


            ' bride
            ' county
            Dim prev_marriage_loc As String = ""
            If Not String.IsNullOrEmpty("Bride: Last Marriage: County") Then
                If Not IsDBNull(dr("Bride: Last Marriage: County")) Then
                    prev_marriage_loc = Trim(dr("Bride: Last Marriage: County"))
                End If
            End If
            ' The previous marriage county is kept as free text and copied to
            ' PreviousMarriageLocation on the party.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousMarriageLocation", .SingleValue = prev_marriage_loc})


            ' bride
            ' prev last name
            Dim prev_last_name As String = ""
            If Not String.IsNullOrEmpty("Bride: Previous Last Name") Then
                If Not IsDBNull(dr("Bride: Previous Last Name")) Then
                    prev_last_name = Trim(dr("Bride: Previous Last Name"))
                End If
            End If
            ' Previous names are preferred over the post-marriage names when the party's main name
            ' fields are filled below.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousLastName", .SingleValue = prev_last_name})

            ' bride
            ' prev first name
            Dim prev_first_name As String = ""
            If Not String.IsNullOrEmpty("Bride: Previous First Name") Then
                If Not IsDBNull(dr("Bride: Previous First Name")) Then
                    prev_first_name = Trim(dr("Bride: Previous First Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousFirstName", .SingleValue = prev_first_name})

            ' bride
            ' prev middle name
            Dim prev_mid_name As String = ""
            If Not String.IsNullOrEmpty("Bride: Previous Middle Name") Then
                If Not IsDBNull(dr("Bride: Previous Middle Name")) Then
                    prev_mid_name = Trim(dr("Bride: Previous Middle Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousMiddleName", .SingleValue = prev_mid_name})



            ' bride
            ' alt last name
            Dim alt_last_name As String = ""
            If Not String.IsNullOrEmpty("Post Marriage: Bride: Last Name") Then
                If Not IsDBNull(dr("Post Marriage: Bride: Last Name")) Then
                    alt_last_name = Trim(dr("Post Marriage: Bride: Last Name"))
                End If
            End If
            ' Post-marriage names go into the Alt name fields and also serve as the fallback for
            ' any previous name part that comes back empty.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltLastName", .SingleValue = alt_last_name})

            ' bride
            ' alt first name
            Dim alt_first_name As String = ""
            If Not String.IsNullOrEmpty("Post Marriage: Bride: First Name") Then
                If Not IsDBNull(dr("Post Marriage: Bride: First Name")) Then
                    alt_first_name = Trim(dr("Post Marriage: Bride: First Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltFirstName", .SingleValue = alt_first_name})

            ' bride
            ' alt middle name
            Dim alt_mid_name As String = ""
            If Not String.IsNullOrEmpty("Post Marriage: Bride: Middle Name") Then
                If Not IsDBNull(dr("Post Marriage: Bride: Middle Name")) Then
                    alt_mid_name = Trim(dr("Post Marriage: Bride: Middle Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltMiddleName", .SingleValue = alt_mid_name})


            ' bride
            ' felon indicator y/n
            Dim felon As String = ""
            If Not String.IsNullOrEmpty("Bride: Felon Indicator (Y/N)") Then
                If Not IsDBNull(dr("Bride: Felon Indicator (Y/N)")) Then
                    felon = Trim(dr("Bride: Felon Indicator (Y/N)"))
                End If
            End If
            ' The Y/N indicator is passed as plain text; whatever the cleaner makes of it is
            ' copied to HasFelonyConviction.
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "HasFelonyConviction", .SingleValue = felon})

            ' bride
            ' prev felon jurisdiction
            Dim felonyJur As String = ""
            If Not String.IsNullOrEmpty("Bride: Felony Jurisdiction") Then
                If Not IsDBNull(dr("Bride: Felony Jurisdiction")) Then
                    felonyJur = Trim(dr("Bride: Felony Jurisdiction"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "FelonyLocation", .SingleValue = felonyJur})


            ' bride
            ' party type = 2 (female)
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "Type", .SingleValue = 2})

            ' A fresh list per party so each StoreMarriageParties call saves only the party just
            ' built.
            parties = New List(Of ConversionStorage.Domain.MarriageParty)
            ' The dirty list now holds fourteen fields ending with the fixed Type of 2, which the
            ' party object reads as PartyType.
            cleanParty = MarriagePartyTextCleaner.Clean(dirtyPartyFields)

            ' GetEndReasonID returning 0 is taken to mean no matching reason exists; the reason is
            ' then inserted as active and looked up again to get its new ID. A Nothing reason is
            ' written as an empty string.
            Dim endReasonId As Integer = GetEndReasonID(conDest, cleanParty.PreviousEndReason)
            If endReasonId = 0 Then
                sql = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES (@Reason, 1)"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Reason", If(cleanParty.PreviousEndReason, String.Empty))
                cmdDest.ExecuteNonQuery()
                ' Clearing is required because cmdDest is shared; without it the @Reason parameter
                ' would still be attached when the next statement adds its own parameters.
                cmdDest.Parameters.Clear()

                endReasonId = GetEndReasonID(conDest, cleanParty.PreviousEndReason)
            End If

            ' Same insert-then-look-up-again pattern as the end reason, keeping MarriageRaces
            ' supplied with every race text met during the run.
            Dim raceId As Integer = GetRaceID(conDest, cleanParty.Race)
            If raceId = 0 Then
                sql = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES (@Race, 1)"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Race", If(cleanParty.Race, String.Empty))
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()
                raceId = GetRaceID(conDest, cleanParty.Race)
            End If

            ' Each name part is chosen on its own: the previous name when it is non-empty,
            ' otherwise the post-marriage name. With PrevLastName empty, PrevFirstName set and
            ' AltLastName set, LastName takes the Alt value while FirstName keeps the previous
            ' one. The party is linked to the license through licenseId read above.
            party = New ConversionStorage.Domain.MarriageParty With {
                              .LicenseID = licenseId,
                              .Type = cleanParty.PartyType,
                              .LastName = If(String.IsNullOrEmpty(cleanParty.PrevLastName), cleanParty.AltLastName, cleanParty.PrevLastName),
                              .FirstName = If(String.IsNullOrEmpty(cleanParty.PrevFirstName), cleanParty.AltFirstName, cleanParty.PrevFirstName),
                              .MiddleName = If(String.IsNullOrEmpty(cleanParty.PrevMiddleName), cleanParty.AltMiddleName, cleanParty.PrevMiddleName),
                              .MarrigeCount = cleanParty.MarriageCount,
                              .CourtType = String.Empty,
                              .ResidenceCounty = cleanParty.County,
                              .BirthPlace = cleanParty.BirthPlace,
                              .RaceID = raceId,
                              .DateEnded = cleanParty.DateEnded,
                              .EndReasonID = endReasonId,
                              .MaidenName = String.Empty,
                              .MaritalStatus = String.Empty,
                              .ProofDescription = String.Empty,
                              .MaritalStatusID = 0,
                              .SSN = String.Empty,
                              .PreviousMarriageLocation = cleanParty.PreviousMarriageLocation,
                              .FatherBirthLocation = String.Empty,
                              .FatherName = String.Empty,
                              .FatherPOB = 0,
                              .MotherBirthLocation = String.Empty,
                              .MotherName = String.Empty,
                              .MotherPOB = 0,
                              .Street = String.Empty,
                              .City = String.Empty,
                              .State = 0,
                              .Zip = String.Empty,
                              .AltCity = String.Empty,
                              .AltCounty = String.Empty,
                              .BirthName = String.Empty,
                              .AltFirstName = cleanParty.AltFirstName,
                              .AltMiddleName = cleanParty.AltMiddleName,
                              .AltLastName = cleanParty.AltLastName,
                              .FelonyLocation = cleanParty.FelonlyLocation,
                              .HasFelonyConviction = cleanParty.HasFelonyConviction
             }
            parties.Add(party)
            ' The party must be stored before the identity read below, since the parent inserts
            ' need its ID.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(parties)

            ' get the ident value of the party that was saved
            sql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = sql
            ' partyId now holds the bride's identity; it is overwritten later by the groom's, so
            ' the bride's parents must be inserted before that happens.
            partyId = Val(cmdDest.ExecuteScalar & "")


            ' convert applicant parents
            brideFathersTable = New DataTable
            ' Section 2 selects the bride's parents and rec_type 'F' the fathers; docNumber is an
            ' Integer, so it is concatenated into the query as plain digits.
            sql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & docNumber & " AND section = 2 and rec_type = 'F'"
            cmdCheck.CommandText = sql
            daSrc.SelectCommand = cmdCheck
            ' The table was just recreated, so after Fill it holds only this record's matching
            ' rows.
            daSrc.Fill(brideFathersTable)

            ' Every matching source row is a candidate; a record can yield zero, one or several
            ' father rows.
            For Each row In brideFathersTable.Rows
                fatherLast = ""
                fatherMiddle = ""
                fatherFirst = ""
                If Not IsDBNull(row("FirstName")) Then
                    fatherFirst = Trim(row("FirstName"))
                End If

                If Not IsDBNull(row("MiddleName")) Then
                    fatherMiddle = Trim(row("MiddleName"))
                End If

                If Not IsDBNull(row("LastName")) Then
                    fatherLast = Trim(row("LastName"))
                End If
                ' A parent is written only when a last name exists; a row with just a first or
                ' middle name is skipped.
                If Not String.IsNullOrEmpty(fatherLast) Then

                    ' partyId is inlined as a number while the names go through parameters; Type 1
                    ' is used for fathers and Type 2 for mothers in MarriagePartyParents.
                    sql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) VALUES (" _
                        & partyId & ", @FirstName, @MiddleName, @LastName, " _
                        & 1 & ")"

                    cmdDest.CommandText = sql
                    cmdDest.Parameters.AddWithValue("@FirstName", fatherFirst)
                    cmdDest.Parameters.AddWithValue("@MiddleName", fatherMiddle)
                    cmdDest.Parameters.AddWithValue("@LastName", fatherLast)
                    cmdDest.ExecuteNonQuery()
                    ' Parameters are cleared so the next loop pass can add @FirstName, @MiddleName
                    ' and @LastName again on the same command.
                    cmdDest.Parameters.Clear()
                End If
            Next


            ' convert applicant parents
            brideMothersTable = New DataTable
            ' Same lookup as for fathers with rec_type 'M', still section 2 for the bride.
            sql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & docNumber & " AND section = 2 and rec_type = 'M'"
            cmdCheck.CommandText = sql
            daSrc.SelectCommand = cmdCheck
            daSrc.Fill(brideMothersTable)

            For Each row In brideMothersTable.Rows
                motherLast = ""
                motherMiddle = ""
                motherFirst = ""
                If Not IsDBNull(row("FirstName")) Then
                    motherFirst = Trim(row("FirstName"))
                End If

                If Not IsDBNull(row("MiddleName")) Then
                    motherMiddle = Trim(row("MiddleName"))
                End If

                If Not IsDBNull(row("LastName")) Then
                    motherLast = Trim(row("LastName"))
                End If
                If Not String.IsNullOrEmpty(motherLast) Then

                    ' Mothers are inserted with Type 2 against the same bride partyId.
                    sql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) VALUES (" _
                        & partyId & ", @FirstName, @MiddleName, @LastName, " _
                        & 2 & ")"

                    cmdDest.CommandText = sql
                    cmdDest.Parameters.AddWithValue("@FirstName", motherFirst)
                    cmdDest.Parameters.AddWithValue("@MiddleName", motherMiddle)
                    cmdDest.Parameters.AddWithValue("@LastName", motherLast)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()
                End If
            Next

            ' GROOM BELOW

            ' convert the groom
            dirtyPartyFields = New List(Of DirtyFieldData)

            ' groom
            ' residence county

            county = ""
            ' Groom fields come from columns prefixed "Groom:" and fill a new dirty list, so
            ' nothing from the bride's list carries over.
            If Not String.IsNullOrEmpty("Groom: Residence County") Then
                If Not IsDBNull(dr("Groom: Residence County")) Then
                    county = Trim(dr("Groom: Residence County"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "ResidenceCounty", .SingleValue = county})
            ' groom
            ' birth city

            birthCity = ""
            If Not String.IsNullOrEmpty("Groom: Birth City") Then
                If Not IsDBNull(dr("Groom: Birth City")) Then
                    birthCity = Trim(dr("Groom: Birth City"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "BirthPlace", .SingleValue = birthCity})

            ' groom
            ' race

            race = ""
            If Not String.IsNullOrEmpty("Groom: Race") Then
                If Not IsDBNull(dr("Groom: Race")) Then
                    race = Trim(dr("Groom: Race"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "Race", .SingleValue = race})

            ' groom
            ' number of previous marriage
            marriageNumber = 0
            If Not String.IsNullOrEmpty("Groom: Number of Previous Marriages (1,2,3,...)") Then
                If Not IsDBNull(dr("Groom: Number of Previous Marriages (1,2,3,...)")) Then
                    ' Read and converted the same way as the bride's count, with Val returning 0
                    ' for non-numeric text.
                    marriageNumber = Val(dr("Groom: Number of Previous Marriages (1,2,3,...)") & "")
                End If
            End If

            ' As for the bride, the stored count includes this marriage, so 1 previous marriage is
            ' stored as 2.
            marriageNumber = marriageNumber + 1

            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "MarriageCount", .SingleValue = marriageNumber})

            ' groom
            ' Last marriage END (MM/(mm/dd?)/YYYY
            prev_marriage_end = ""
            If Not String.IsNullOrEmpty("Groom: Last Marriage: End Date (MM/DD/YYYY)") Then
                If Not IsDBNull(dr("Groom: Last Marriage: End Date (MM/DD/YYYY)")) Then
                    prev_marriage_end = Trim(dr("Groom: Last Marriage: End Date (MM/DD/YYYY)"))
                End If
            End If

            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Date, .FieldName = "DateEnded", .SingleValue = prev_marriage_end})

            ' groom
            ' death, dissolution or invalidity
            reason_end_last_marriage = ""
            If Not String.IsNullOrEmpty("Groom: Last Marriage: Death, Dissolution or Invalidity") Then
                If Not IsDBNull(dr("Groom: Last Marriage: Death, Dissolution or Invalidity")) Then
                    reason_end_last_marriage = Trim(dr("Groom: Last Marriage: Death, Dissolution or Invalidity"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "EndReason", .SingleValue = reason_end_last_marriage})


            ' groom
            ' county
            prev_marriage_loc = ""
            If Not String.IsNullOrEmpty("Groom: Last Marriage: County") Then
                If Not IsDBNull(dr("Groom: Last Marriage: County")) Then
                    prev_marriage_loc = Trim(dr("Groom: Last Marriage: County"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousMarriageLocation", .SingleValue = prev_marriage_loc})

            ' groom
            ' prev last name
            prev_last_name = ""
            If Not String.IsNullOrEmpty("Groom: Previous Last Name") Then
                If Not IsDBNull(dr("Groom: Previous Last Name")) Then
                    prev_last_name = Trim(dr("Groom: Previous Last Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousLastName", .SingleValue = prev_last_name})

            ' groom
            ' prev first name
            Dim groom_prev_first_name As String = ""
            If Not String.IsNullOrEmpty("Groom: Previous First Name") Then
                If Not IsDBNull(dr("Groom: Previous First Name")) Then
                    groom_prev_first_name = Trim(dr("Groom: Previous First Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousFirstName", .SingleValue = groom_prev_first_name})

            ' groom
            ' prev middle name

            prev_mid_name = ""
            If Not String.IsNullOrEmpty("Groom: Previous Middle Name") Then
                If Not IsDBNull(dr("Groom: Previous Middle Name")) Then
                    prev_mid_name = Trim(dr("Groom: Previous Middle Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PreviousMiddleName", .SingleValue = prev_mid_name})


            ' groom
            ' alt last name

            alt_last_name = ""
            ' The groom's post-marriage name columns fill the same Alt fields used as fallbacks
            ' below.
            If Not String.IsNullOrEmpty("Post Marriage: Groom: Last Name") Then
                If Not IsDBNull(dr("Post Marriage: Groom: Last Name")) Then
                    alt_last_name = Trim(dr("Post Marriage: Groom: Last Name"))

                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltLastName", .SingleValue = alt_last_name})

            ' groom
            ' alt first name

            alt_first_name = ""
            If Not String.IsNullOrEmpty("Post Marriage: Groom: First Name") Then
                If Not IsDBNull(dr("Post Marriage: Groom: First Name")) Then
                    alt_first_name = Trim(dr("Post Marriage: Groom: First Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltFirstName", .SingleValue = alt_first_name})

            ' groom
            ' alt middle name


            Dim groom_alt_mid_name As String = ""
            If Not String.IsNullOrEmpty("Post Marriage: Groom: Middle Name") Then
                If Not IsDBNull(dr("Post Marriage: Groom: Middle Name")) Then
                    groom_alt_mid_name = Trim(dr("Post Marriage: Groom: Middle Name"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "AltMiddleName", .SingleValue = groom_alt_mid_name})


            ' groom
            ' felon indicator y/n

            Dim groom_felon As String = ""
            If Not String.IsNullOrEmpty("Groom: Felon Indicator (Y/N)") Then
                If Not IsDBNull(dr("Groom: Felon Indicator (Y/N)")) Then
                    groom_felon = Trim(dr("Groom: Felon Indicator (Y/N)"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "HasFelonyConviction", .SingleValue = groom_felon})

            ' groom
            ' prev felon jurisdiction

            Dim groom_felony_jur As String = ""
            If Not String.IsNullOrEmpty("Groom: Felony Jurisdiction") Then
                If Not IsDBNull(dr("Groom: Felony Jurisdiction")) Then
                    groom_felony_jur = Trim(dr("Groom: Felony Jurisdiction"))
                End If
            End If
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "FelonyLocation", .SingleValue = groom_felony_jur})

            ' groom
            ' party type = 1
            dirtyPartyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "Type", .SingleValue = 1})

            ' New list so the groom is stored alone and the bride is not saved a second time.
            parties = New List(Of ConversionStorage.Domain.MarriageParty)
            ' The groom's list ends with Type 1, set after all the groom's field values.
            cleanParty = MarriagePartyTextCleaner.Clean(dirtyPartyFields)

            ' Same find-or-insert rule as for the bride; a reason already inserted for the bride
            ' is found here without a second insert.
            Dim groom_endReasonId As Integer = GetEndReasonID(conDest, cleanParty.PreviousEndReason)
            If groom_endReasonId = 0 Then
                sql = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES (@Reason, 1)"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Reason", If(cleanParty.PreviousEndReason, String.Empty))
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()

                groom_endReasonId = GetEndReasonID(conDest, cleanParty.PreviousEndReason)
            End If

            ' A race already seen for the bride or an earlier record is found here without
            ' inserting it again.
            Dim groom_raceId As Integer = GetRaceID(conDest, cleanParty.Race)
            If groom_raceId = 0 Then
                sql = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES (@Race, 1)"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Race", If(cleanParty.Race, String.Empty))
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()
                groom_raceId = GetRaceID(conDest, cleanParty.Race)
            End If
            ' Built with the same field mapping and name fallback as the bride, using the groom's
            ' IDs; only the cleaned values and the Type differ.
            party = New ConversionStorage.Domain.MarriageParty With {
                .LicenseID = licenseId,
                .Type = cleanParty.PartyType,
                .LastName = If(String.IsNullOrEmpty(cleanParty.PrevLastName), cleanParty.AltLastName, cleanParty.PrevLastName),
                .FirstName = If(String.IsNullOrEmpty(cleanParty.PrevFirstName), cleanParty.AltFirstName, cleanParty.PrevFirstName),
                .MiddleName = If(String.IsNullOrEmpty(cleanParty.PrevMiddleName), cleanParty.AltMiddleName, cleanParty.PrevMiddleName),
                .MarrigeCount = cleanParty.MarriageCount,
                .CourtType = String.Empty,
                .ResidenceCounty = cleanParty.County,
                .BirthPlace = cleanParty.BirthPlace,
                .RaceID = groom_raceId,
                .DateEnded = cleanParty.DateEnded,
                .EndReasonID = groom_endReasonId,
                .MaidenName = String.Empty,
                .MaritalStatus = String.Empty,
                .ProofDescription = String.Empty,
                .MaritalStatusID = 0,
                .SSN = String.Empty,
                .PreviousMarriageLocation = cleanParty.PreviousMarriageLocation,
                .FatherBirthLocation = String.Empty,
                .FatherName = String.Empty,
                .FatherPOB = 0,
                .MotherBirthLocation = String.Empty,
                .MotherName = String.Empty,
                .MotherPOB = 0,
                .Street = String.Empty,
                .City = String.Empty,
                .State = 0,
                .Zip = String.Empty,
                .AltCity = String.Empty,
                .AltCounty = String.Empty,
                .BirthName = String.Empty,
                .AltFirstName = cleanParty.AltFirstName,
                .AltMiddleName = cleanParty.AltMiddleName,
                .AltLastName = cleanParty.AltLastName,
                .FelonyLocation = cleanParty.FelonlyLocation,
                .HasFelonyConviction = cleanParty.HasFelonyConviction
                }
            parties.Add(party)
            ' Stored before the identity read so the groom's parents get his ID.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(parties)

            ' get the ident value of the party that was saved
            sql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = sql
            ' partyId now points at the groom, which is why the groom's parent queries follow this
            ' line.
            partyId = Val(cmdDest.ExecuteScalar & "")

            ' convert applicant parents
            groomFathersTable = New DataTable
            ' Section 1 selects the groom's parents from the same parent table used for the bride.
            sql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & docNumber & " AND section = 1 and rec_type = 'F'"
            cmdCheck.CommandText = sql
            daSrc.SelectCommand = cmdCheck
            daSrc.Fill(groomFathersTable)

            For Each row In groomFathersTable.Rows
                fatherLast = ""
                fatherMiddle = ""
                fatherFirst = ""
                If Not IsDBNull(row("FirstName")) Then
                    fatherFirst = Trim(row("FirstName"))
                End If

                If Not IsDBNull(row("MiddleName")) Then
                    fatherMiddle = Trim(row("MiddleName"))
                End If

                If Not IsDBNull(row("LastName")) Then
                    fatherLast = Trim(row("LastName"))
                End If
                ' Same rule as for the bride: fathers without a last name are not written.
                If Not String.IsNullOrEmpty(fatherLast) Then

                    sql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) VALUES (" _
                        & partyId & ", @FirstName, @MiddleName, @LastName, " _
                        & 1 & ")"

                    cmdDest.CommandText = sql
                    cmdDest.Parameters.AddWithValue("@FirstName", fatherFirst)
                    cmdDest.Parameters.AddWithValue("@MiddleName", fatherMiddle)
                    cmdDest.Parameters.AddWithValue("@LastName", fatherLast)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()
                End If
            Next


            ' convert applicant parents
            groomMothersTable = New DataTable
            sql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & docNumber & " AND section = 1 and rec_type = 'M'"
            cmdCheck.CommandText = sql
            daSrc.SelectCommand = cmdCheck
            daSrc.Fill(groomMothersTable)

            ' Mother rows for the groom follow the same trim, skip and insert steps, with Type 2.
            For Each row In groomMothersTable.Rows
                motherLast = ""
                motherMiddle = ""
                motherFirst = ""
                If Not IsDBNull(row("FirstName")) Then
                    motherFirst = Trim(row("FirstName"))
                End If

                If Not IsDBNull(row("MiddleName")) Then
                    motherMiddle = Trim(row("MiddleName"))
                End If

                If Not IsDBNull(row("LastName")) Then
                    motherLast = Trim(row("LastName"))
                End If

                ' A mother with an empty last name produces no row.
                If Not String.IsNullOrEmpty(motherLast) Then

                    sql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) VALUES (" _
                        & partyId & ", @FirstName, @MiddleName, @LastName, " _
                        & 2 & ")"

                    cmdDest.CommandText = sql
                    cmdDest.Parameters.AddWithValue("@FirstName", motherFirst)
                    cmdDest.Parameters.AddWithValue("@MiddleName", motherMiddle)
                    cmdDest.Parameters.AddWithValue("@LastName", motherLast)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()
                End If
            Next

            ' ====  WITNESS 1 ====================================

            witness1 = ""
            ' Witness columns are read by name without a prior empty-name check, so both columns
            ' must exist in the source result.
            If Not IsDBNull(dr("Witness 1")) Then
                witness1 = Trim(dr("Witness 1"))
            End If
            ' ==== WITNESS 2 ====================================

            witness2 = ""
            If Not IsDBNull(dr("Witness 2")) Then
                witness2 = Trim(dr("Witness 2"))
            End If

            ' A witness row is written only when the name is non-empty and is linked to this
            ' record's license through licenseId.
            If Not String.IsNullOrEmpty(witness1) Then
                sql = "INSERT INTO MarriageWitnesses ([Name],[LicenseID], [Type]) VALUES (@Name, " _
                    & licenseId & ", " _
                    & 1 & ")"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Name", witness1)
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()

            End If


            ' The second witness is inserted the same way and also stored with Type 1, unlike the
            ' official row below which uses Type 4.
            If Not String.IsNullOrEmpty(witness2) Then
                sql = "INSERT INTO MarriageWitnesses ([Name], [LicenseID], [Type]) VALUES (@Name, " _
                    & licenseId & ", " _
                    & 1 & ")"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Name", witness2)
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()
            End If

            ' ============ OFFICIAL STUFF ================================

            ' ====  OFFICIAL 1: Name ===========================


            Dim official1Name As String = ""
            ' Official 1 is read into four strings; only name, title and address decide below
            ' whether a row is written.
            If Not IsDBNull(dr("Official 1: Name")) Then
                official1Name = Trim(dr("Official 1: Name"))
            End If

            ' ==== OFFICIAL 1 TITLE =======================

            Dim official1Title As String = ""
            If Not IsDBNull(dr("Official 1: Title")) Then
                official1Title = Trim(dr("Official 1: Title"))
            End If

            ' ===== ADDRESS ======================

            Dim official1Address As String = ""
            If Not IsDBNull(dr("Official 1: Address")) Then
                official1Address = Trim(dr("Official 1: Address"))
            End If

            ' ==== credentials stored at ========================

            Dim official1Credentials As String = ""
            If Not IsDBNull(dr("Official 1: Credentials Stored At")) Then
                official1Credentials = Trim(dr("Official 1: Credentials Stored At"))
            End If

            ' ==== OFFICIAL 1 ===========================

            If Not String.IsNullOrEmpty(official1Address) Or Not String.IsNullOrEmpty(official1Name) Or Not String.IsNullOrEmpty(official1Title) Then
                ' Reached when any of address, name or title is non-empty; credentials alone do
                ' not trigger an insert. The official is stored in MarriageWitnesses with Type 4,
                ' and its credentials text goes to CredentialsRecorded.
                sql = "INSERT INTO MarriageWitnesses ([LicenseID], [Name], [Title], [Street], [Type], [CredentialsRecorded]) VALUES (" _
                    & licenseId & ", @Name, @Title, @Street, " _
                    & 4 & ", @CredentialsRecorded)"
                cmdDest.CommandText = sql
                cmdDest.Parameters.AddWithValue("@Name", official1Name)
                cmdDest.Parameters.AddWithValue("@Title", official1Title)
                cmdDest.Parameters.AddWithValue("@Street", official1Address)
                cmdDest.Parameters.AddWithValue("@CredentialsRecorded", official1Credentials)
                cmdDest.ExecuteNonQuery()
                ' Cleared so the next record's first parameterized statement starts with an empty
                ' parameter collection.
                cmdDest.Parameters.Clear()
            End If

        End While

        ' free up resources
        dr.Close()
        ' These lines run only after the loop finishes normally; there is no Try/Finally, so an
        ' exception inside the loop leaves them unexecuted.
        cmdSrc.Dispose()
        cmdCheck.Dispose()
        cmdDest.Dispose()
    End Sub
End Class
