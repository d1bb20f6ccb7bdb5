' Converts records from a source database into the destination system: document rows, legal
' descriptions and parties. ConvertOracleDocs reads DOCUMENT rows over ODBC, resolves the creating
' and modifying users against the destination and reads each document's binary data from one of
' two tables. ConvertLegals and ConvertParties read none_INST_INDEX by GrantCode, map each row's
' FeeNum to a destination document through GetDocID, number rows within each document, and pass
' records to DataController. Both need a department chosen in cboDepartments, and rows whose
' document is not yet in the destination are logged and skipped.
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports ConversionStorage.Domain
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Log writer shared by ConvertLegals and ConvertParties, which call Flush on it after every
    ''' store attempt, so it must be open before either runs.
    ''' </summary>
    Private mLogWriter As StreamWriter

    ''' <summary>
    ''' Streams matching DOCUMENT rows ordered by DOCUMENTID and, per row, resolves user IDs,
    ''' rebuilds the created and modified timestamps and reads the document's data blob.
    ''' </summary>
    Public Sub ConvertOracleDocs(ByVal conSrc As System.Data.Common.DbConnection, ByVal conDest As System.Data.SqlClient.SqlConnection)

        Dim strConnectString As String	'Conversion database connection string
        Dim cmdQuery, cmdQuery2 As System.Data.Odbc.OdbcCommand
        Dim cmdInsert, cmdInsert2 As System.Data.SqlClient.SqlCommand

        ' A second destination connection built from the text in txtDestDatabase, opened here and
        ' closed at the end of the method.
        Dim conConversionDB As New SqlClient.SqlConnection

        cmdQuery = New System.Data.Odbc.OdbcCommand
        cmdInsert2 = New SqlClient.SqlCommand
        cmdQuery2 = New System.Data.Odbc.OdbcCommand
        cmdInsert = New System.Data.SqlClient.SqlCommand

        'Declare general-purpose variables.

        Dim dtmCreatedDate As DateTime
        Dim intCreatedUserID As Integer
        Dim strCreatedUser As String
        Dim strInstrument As String = String.Empty	'Instrument type
        Dim intGrantor As Integer	'Grantor index
        Dim strDocumentID As String
        Dim strLegal As String	'Legal description
        Dim strRowMessage As String	'Processing message for the row currently being processed.
        Dim intDocType As Integer	'Document type identifier for the Laserfiche interface
        Dim dtmModifiedDate As DateTime
        Dim intTransferUserID As Integer
        Dim strTransferUser As String
        Dim strTransferDate, strTitle As String
        Dim strDocumentType As String = String.Empty
        Dim strBackupFilename As String = String.Empty
        Dim strImagePath As String = String.Empty
        Dim intPageCount As Integer = 0
        Dim strQuery As String
        Dim strToken As String = String.Empty
        Dim strAccessFilter As String = String.Empty	'Access-Source filter.
        Dim intPosition As Integer = 1	'Row counter
        Dim intRow As Integer = 0	'Row being processed.
        Dim strImagePrefix As String = String.Empty
        Dim strDateFilter As String = String.Empty
        Dim strType As String = String.Empty
        Dim strExcludeList As String = String.Empty
        Dim strClause As String = String.Empty
        Dim decDocNumber As Decimal = 0	'Document number being processed.
        Dim strLimit As String = String.Empty
        Dim strLimitPrefix As String = String.Empty
        Dim strBookPageFilter As String = String.Empty
        Dim intFileSize As Integer = 0

        ' The ODBC command takes conSrc, so the connection passed in must be an OdbcConnection at
        ' run time.
        cmdQuery.Connection = conSrc
        strConnectString = txtDestDatabase.Text
        conConversionDB.ConnectionString = strConnectString

        conConversionDB.Open()
        cmdInsert2.Connection = conConversionDB

        cmdQuery2.Connection = conSrc
        cmdInsert.Connection = conDest

        'Get the image root path.

        strQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdInsert.CommandText = strQuery
        ' The option value gets "\Images\" appended, e.g. "D:\Res" becomes "D:\Res\Images\"; if no
        ' option row exists, the scalar is Nothing and the path is just "\Images\".
        strImagePath = cmdInsert.ExecuteScalar() & "\Images\"

        Dim intDeptID As Integer
        Dim strImageQuery As String
        Dim bytDocumentData() As Byte
        Dim strCreatedDateText, strMD5Value, strModifiedDateText, strDocumentDataTable As String
        Dim bytDocumentCheck() As Byte

        'Build the age filter clause

        If Not String.IsNullOrEmpty(strToken) Then
            ' When a token is set, reading resumes at that DOCUMENTID; the comparison is textual
            ' because the value is quoted.
            strAccessFilter = "AND DOCUMENTID >= '" & strToken & "' "
        Else
            strAccessFilter = String.Empty
        End If

        ' "ALL", "all" and "*" mean no row limit; any other non-empty value becomes a TOP prefix.
        If strLimit = "ALL" Or strLimit = "all" Or strLimit = "*" Then strLimit = String.Empty
        If Not String.IsNullOrEmpty(strLimit) Then strLimitPrefix = " Top " & strLimit
        ' With strLimit "500" the text starts "SELECT Top 500 * FROM DOCUMENT"; the ORDER BY keeps
        ' the token filter meaningful as a resume point.
        strQuery = "SELECT" & strLimitPrefix & " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & strAccessFilter & "ORDER BY DOCUMENTID"

        cmdQuery.CommandText = strQuery

        Dim rs As OdbcDataReader = cmdQuery.ExecuteReader

        'Main processing loop for this method.

        Do While rs.Read

            ' Appending String.Empty turns a DBNull column into an empty string instead of raising
            ' an error.
            strDocumentID = rs("DOCUMENTID") & String.Empty
            strTransferUser = rs("MODIFIEDBY") & String.Empty
            ' Each row costs two user lookups against the destination connection, one for the
            ' modifier and one for the creator.
            intTransferUserID = GetUserID(conDest, strTransferUser)
            strCreatedUser = rs("CREATEDBY") & String.Empty
            intCreatedUserID = GetUserID(conDest, strCreatedUser)

            ' The date part and time part are rendered as text and parsed back with CDate, so the
            ' result follows the current culture's date format.
            dtmCreatedDate = CDate(DateValue(rs("CREATEDATE")) & " " & TimeValue(rs("CREATEDATE")))
            dtmModifiedDate = CDate(DateValue(rs("MODIFICATIONDATE")) & " " & TimeValue(rs("MODIFICATIONDATE")))

            strDocumentDataTable = String.Empty

            ' Probe query: the primary DOCUMENTDATA table is checked first for this document.
            strQuery = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(strDocumentID) & "'"
            cmdQuery2.CommandText = strQuery
            bytDocumentCheck = CType(cmdQuery2.ExecuteScalar, Byte())

            ' ExecuteScalar returns Nothing when no row matches, which is what sends the lookup to
            ' DOCUMENTDATA2.
            If bytDocumentCheck IsNot Nothing Then
                strDocumentDataTable = "DOCUMENTDATA"
            Else
                strDocumentDataTable = "DOCUMENTDATA2"
            End If

            ' The blob is read again from whichever table the probe chose, so a document found in
            ' DOCUMENTDATA is fetched twice.
            strQuery = "SELECT DOCUMENTDATA FROM " & strDocumentDataTable & " WHERE DOCUMENTID = '" & SqlSafe(strDocumentID) & "'"
            cmdQuery2.CommandText = strQuery
            bytDocumentData = CType(cmdQuery2.ExecuteScalar, Byte())
            ' Both date texts take today's date, not the source timestamps parsed above.
            strCreatedDateText = Now.ToShortDateString
            strModifiedDateText = Now.ToShortDateString
            strMD5Value = String.Empty

        Loop

        ' The reader is closed before its command is disposed; conSrc and conDest stay open
        ' because the caller owns them.
        rs.Close()
        cmdQuery2.Dispose()
        cmdQuery.Dispose()
        cmdInsert2.Dispose()
        cmdInsert.Dispose()
        conConversionDB.Close()

    End Sub

    ''' <summary>
    ''' Converts GrantCode 3 rows of none_INST_INDEX into legal records whose Notes carry the row's
    ''' Name; city, subdivision and the other legal fields stay blank or zero.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As System.Data.OleDb.OleDbConnection, ByVal conDest As System.Data.SqlClient.SqlConnection)

        Dim cmdQuery As New System.Data.OleDb.OleDbCommand
        Dim cmdDeptCitySrc As New System.Data.OleDb.OleDbCommand
        Dim cmdInsert As New SqlClient.SqlCommand
        Dim adp As New OleDb.OleDbDataAdapter
        Dim dtr As OleDbDataReader
        Dim dt As New DataTable
        cmdQuery.Connection = conSrc
        cmdDeptCitySrc.Connection = conSrc
        cmdInsert.Connection = conDest

        ' Cleared on entry so the caller can tell whether this run stopped for a missing
        ' department.
        mWarning = False

        Dim records As Integer
        Dim row As DataRow
        Dim quer As String
        Dim dept As String

        Dim legalRecord As Domain.Legal
        Dim retItem As DirtyFieldData
        Dim dirtyFields As List(Of DirtyFieldData)
        Dim departmentId As Integer
        Dim count As Integer
        Dim docID As Integer
        Dim docNumber As String
        Dim deptCity As Integer
        Dim deptSubdiv As Integer
        Dim legalDesc As String
        Dim prevDocNo As String
        Dim legalSort As String

        Dim notes As String
        Dim fieldName As String

        ' Without a department, nothing is read or written and mWarning is set.
        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
        Else
            dept = cboDepartments.Text


            ' The department ID scopes every GetDocID lookup below.
            departmentId = GetDepartmentID(conDest, dept)



            ' Sorting by FeeNum keeps all rows of a document adjacent, which the per-document
            ' counter depends on.
            quer = "SELECT * FROM none_INST_INDEX WHERE GrantCode = 3 ORDER BY FeeNum, LineNumber"

            cmdQuery.CommandText = quer

            adp.SelectCommand = cmdQuery

            ' Fill runs the query only to count rows; ExecuteReader then runs it a second time to
            ' stream them.
            adp.Fill(dt)
            records = dt.Rows.Count
            dtr = cmdQuery.ExecuteReader()
            Do While dtr.Read

                Dim legal2 As String = String.Empty
                ' A fresh list per row; the legal path builds it but stores the record from the
                ' local values directly.
                dirtyFields = New List(Of DirtyFieldData)
                fieldName = "FeeNum"
                docNumber = String.Empty

                If Not String.IsNullOrEmpty(fieldName) Then
                    If Not IsDBNull(dtr(fieldName)) Then
                        ' Trimmed FeeNum; a NULL FeeNum leaves docNumber empty.
                        docNumber = Trim(dtr(fieldName))


                    End If

                    retItem = New DirtyFieldData
                    retItem.DataType = ConvertedDataType.String
                    retItem.FieldName = "DocNumber"
                    retItem.SingleValue = docNumber
                    dirtyFields.Add(retItem)

                End If

                ' Resolves the source FeeNum to the destination document in the selected
                ' department; a result of 0 or less means no match.
                docID = GetDocID(conDest, docNumber, departmentId)

                legalDesc = ""
                legalSort = String.Empty



                ' Numbering restarts whenever FeeNum changes: rows with FeeNum A, A, B get counts
                ' 1, 2, 1.
                If prevDocNo <> docNumber Then
                    count = 0
                End If

                count += 1

                ' legalSort is empty here, so the Sort field and the status text carry no number;
                ' the stored LegalSort uses count instead.
                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.Numeric
                retItem.FieldName = "Sort"
                retItem.SingleValue = legalSort
                dirtyFields.Add(retItem)

                fieldName = "Name"

                notes = String.Empty

                If Not String.IsNullOrEmpty(fieldName) Then
                    If Not IsDBNull(dtr(fieldName)) Then
                        ' The Name column becomes the legal record's notes, trimmed, or empty when
                        ' NULL.
                        notes = Trim(dtr(fieldName))

                    End If
                End If

                ' No city or subdivision is mapped for these legals, so both IDs are 0.
                deptCity = 0
                deptSubdiv = 0

                UpdateStatus("Converting unplatted legal " & legalSort & " for doc " & docNumber, False)

                ' Apart from DocID, Notes and LegalSort, every field is set to an empty string or
                ' 0.
                legalRecord = New Domain.Legal
                legalRecord.DocID = docID
                legalRecord.CityID = deptCity
                legalRecord.SubdivisionID = deptSubdiv
                legalRecord.Lot = String.Empty
                legalRecord.Block = String.Empty
                legalRecord.Twp = String.Empty
                legalRecord.Rge = String.Empty
                legalRecord.Sec = String.Empty

                legalRecord.Legal = String.Empty
                legalRecord.Notes = notes
                legalRecord.Custom1 = String.Empty
                legalRecord.Custom2 = String.Empty
                legalRecord.Custom3 = String.Empty
                legalRecord.LegalSort = count
                legalRecord.SurveyName = String.Empty
                legalRecord.AbstractNumber = 0
                legalRecord.Page = 0
                legalRecord.LegalCompare = 0


                ' Only rows whose document was found are stored; a failed store is logged with its
                ' doc number and the loop continues.
                If docID > 0 Then
                    Try
                        DataController.legals.StoreLegal(legalRecord)

                    Catch exLegal As Exception
                        WriteLogEntry(docNumber & "> exception occurred writing legal record: " & exLegal.Message)
                    Finally
                        ' Flushing after each attempt keeps the log on disk even if the run stops
                        ' partway.
                        mLogWriter.Flush()
                    End Try

                Else
                    WriteLogEntry("No document found for legal entry")
                End If

                ' Remembered so the next row can tell whether it belongs to the same document.
                prevDocNo = docNumber

            Loop

            ' The connections are not closed here; they belong to the caller.
            dtr.Close()
            cmdQuery.Dispose()
            cmdDeptCitySrc.Dispose()
            cmdInsert.Dispose()

        End If

    End Sub


    ''' <summary>
    ''' Converts none_INST_INDEX rows into party records in two passes, GrantCode 1 as party type 1
    ''' and then GrantCode 2 as party type 2, numbering parties within each document.
    ''' </summary>
    Public Sub ConvertParties(ByVal conSrc As System.Data.OleDb.OleDbConnection, ByVal conDest As System.Data.SqlClient.SqlConnection)

        Dim cmdQuery As New System.Data.OleDb.OleDbCommand
        Dim cmdInsert As New SqlClient.SqlCommand
        Dim adp As New OleDb.OleDbDataAdapter
        Dim dtr As OleDbDataReader
        Dim dt As New DataTable
        Dim cleanParty As CleanedUpParty
        Dim dirtyFields As List(Of DirtyFieldData)
        Dim retItem As DirtyFieldData
        Dim partyRecord As Domain.Party
        Dim prevDocNo As String
        Dim prevGranteeDocNo As String

        ' Every party record built in both passes is added to grantors; grantees is never filled.
        Dim grantors As New List(Of Domain.Party)
        Dim grantees As New List(Of Domain.Party)

        cmdQuery.Connection = conSrc
        cmdInsert.Connection = conDest

        mWarning = False

        Dim recordsConverted As Integer
        Dim records As Integer

        Dim quer As String
        Dim dept As String
        Dim docNumber As String
        Dim docID As Integer
        Dim departmentId As Integer
        Dim vid As Integer
        Dim count As Integer
        Dim prtyName As String

        Dim strFieldName As String

        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
        Else
            dept = cboDepartments.Text


            departmentId = GetDepartmentID(conDest, dept)

            ' First pass: grantors, ordered so rows of one document are adjacent for SortOrder
            ' numbering.
            quer = "SELECT * FROM none_INST_INDEX WHERE GrantCode = 1 ORDER BY FeeNum, LineNumber"
            cmdQuery.CommandText = quer
            adp.SelectCommand = cmdQuery
            ' Fill loads the rows only for the count in records; the reader re-runs the query to
            ' stream them.
            adp.Fill(dt)
            records = dt.Rows.Count
            dtr = cmdQuery.ExecuteReader
            Do While dtr.Read()

                dirtyFields = New List(Of DirtyFieldData)

                strFieldName = "FeeNum"
                docNumber = String.Empty

                If Not String.IsNullOrEmpty(strFieldName) Then
                    If Not IsDBNull(dtr(strFieldName)) Then
                        docNumber = Trim(dtr(strFieldName))
                    End If
                End If

                ' These name and value pairs are the input PartyTextCleaner.Clean works from; the
                ' stored party takes its name, type and order from the cleaner's result.
                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.String
                retItem.FieldName = "DocNumber"
                retItem.SingleValue = docNumber
                dirtyFields.Add(retItem)


                docID = GetDocID(conDest, docNumber, departmentId)

                strFieldName = "Name"
                prtyName = String.Empty

                If Not String.IsNullOrEmpty(strFieldName) Then
                    If Not IsDBNull(dtr(strFieldName)) Then
                        prtyName = Trim(dtr(strFieldName))
                    End If
                End If

                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.String
                retItem.FieldName = "PartyName"
                retItem.SingleValue = prtyName
                dirtyFields.Add(retItem)

                ' SortOrder restarts at 1 for each new FeeNum, e.g. rows 100, 100, 101 give 1, 2,
                ' 1.
                If prevDocNo <> docNumber Then
                    count = 0
                End If

                count += 1
                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.Numeric
                retItem.FieldName = "SortOrder"
                retItem.SingleValue = count
                dirtyFields.Add(retItem)

                ' Type 1 marks a grantor row.
                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.Numeric
                retItem.FieldName = "PartyType"
                retItem.SingleValue = 1
                dirtyFields.Add(retItem)

                ' The stored record takes its name, type and sort order from the cleaner, not from
                ' the raw values above.
                cleanParty = PartyTextCleaner.Clean(dirtyFields)
                partyRecord = New Domain.Party
                partyRecord.DocumentID = docID
                partyRecord.PartyName = cleanParty.PartyName
                partyRecord.PartyType = cleanParty.PartyType
                partyRecord.SortOrder = cleanParty.SortOrder
                grantors.Add(partyRecord)

                UpdateStatus("Converting party " & prtyName & " for doc " & docNumber, False)

                ' Parties are stored only for a found document; failures are logged with the party
                ' name and the loop moves on.
                If docID > 0 Then
                    Try
                        DataController.Parties.StoreParty(partyRecord)
                    Catch exGrantor As Exception
                        WriteLogEntry(docNumber & "> exception occurred writing grantor record: " & partyRecord.PartyName & ": " & exGrantor.Message)
                    Finally
                        mLogWriter.Flush()
                    End Try


                Else
                    WriteLogEntry("No document found for grantor " & partyRecord.PartyName)
                End If

                prevDocNo = docNumber
            Loop



            ' cmdQuery is reused for the second pass, so its open reader has to be closed before
            ' the command executes again.
            dtr.Close()
            quer = "SELECT * FROM none_INST_INDEX WHERE GrantCode = 2 ORDER BY FeeNum, LineNumber"
            cmdQuery.CommandText = quer
            adp.SelectCommand = cmdQuery
            ' This Fill appends the grantee rows to the same table, and records keeps the grantor
            ' count from the first pass.
            adp.Fill(dt)
            dtr = cmdQuery.ExecuteReader
            Do While dtr.Read()

                dirtyFields = New List(Of DirtyFieldData)

                strFieldName = "FeeNum"
                docNumber = String.Empty

                If Not String.IsNullOrEmpty(strFieldName) Then
                    If Not IsDBNull(dtr(strFieldName)) Then
                        docNumber = Trim(dtr(strFieldName))
                    End If
                End If

                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.String
                retItem.FieldName = "DocNumber"
                retItem.SingleValue = docNumber
                dirtyFields.Add(retItem)


                docID = GetDocID(conDest, docNumber, departmentId)

                strFieldName = "Name"
                prtyName = String.Empty

                If Not String.IsNullOrEmpty(strFieldName) Then
                    If Not IsDBNull(dtr(strFieldName)) Then
                        prtyName = Trim(dtr(strFieldName))
                    End If
                End If

                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.String
                retItem.FieldName = "PartyName"
                retItem.SingleValue = prtyName
                dirtyFields.Add(retItem)

                ' prevGranteeDocNo is a separate tracker that starts as Nothing. For any
                ' non-empty FeeNum, grantee numbering therefore restarts at 1 rather than
                ' continuing from the last grantor document.
                If prevGranteeDocNo <> docNumber Then
                    count = 0
                End If

                ' Within a grantee document, rows 200, 200, 201 get SortOrder 1, 2, 1.
                count += 1
                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.Numeric
                retItem.FieldName = "SortOrder"
                retItem.SingleValue = count
                dirtyFields.Add(retItem)

                retItem = New DirtyFieldData
                retItem.DataType = ConvertedDataType.Numeric
                retItem.FieldName = "PartyType"
                ' Type 2 marks a grantee row.
                retItem.SingleValue = 2
                dirtyFields.Add(retItem)

                cleanParty = PartyTextCleaner.Clean(dirtyFields)
                partyRecord = New Domain.Party
                partyRecord.DocumentID = docID
                partyRecord.PartyName = cleanParty.PartyName
                partyRecord.PartyType = cleanParty.PartyType
                partyRecord.SortOrder = cleanParty.SortOrder
                ' Grantee records are appended to the same grantors list as the first pass.
                grantors.Add(partyRecord)

                UpdateStatus("Converting party " & prtyName & " for doc " & docNumber, False)

                If docID > 0 Then
                    Try
                        DataController.Parties.StoreParty(partyRecord)
                    Catch exGrantee As Exception
                        WriteLogEntry(docNumber & "> exception occurred writing party record: " & partyRecord.PartyName & ": " & exGrantee.Message)
                    Finally
                        mLogWriter.Flush()
                    End Try

                Else
                    WriteLogEntry(" no document found for grantee " & partyRecord.PartyName)
                End If

                ' Tracked separately from prevDocNo so the grantor pass's last document does not
                ' carry into this counter.
                prevGranteeDocNo = docNumber

            Loop

            ' Only the commands are released; both connections stay open for the caller.
            dtr.Close()
            cmdQuery.Dispose()
            cmdInsert.Dispose()

        End If


    End Sub


End Class
