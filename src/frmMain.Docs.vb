' Copies recorded documents from an Access source into the SQL Server destination, one source row
' at a time, as part of the main form. ConvertDocs reads each row of none_INSTRUMENTS and collects
' its raw column values as DirtyFieldData entries. DocumentTextCleaner.Clean turns those entries
' into the typed values of a Document. For each row it then writes, through
' ConversionStorage.DataController, a receipt when fees exist, the document, its event logs and an
' instrument link, and then a receipt item with two balancing transactions. New IDs are read back
' with IDENT_CURRENT on the destination connection right after each store, so every store must
' come before the ID query that follows it. Progress goes to UpdateStatus and problems to
' WriteLogEntry.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ConversionStorage.Domain
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reset to False at the start of each ConvertDocs call and set to True only when no department
    ''' is selected, so a caller can tell that the run stopped before reading any source rows.
    ''' </summary>
    Private mWarning As Boolean
    Private a As DateTime
    ''' <summary>
    ''' Its text names the destination department; ConvertDocs refuses to run while it is empty and
    ''' resolves the name to an ID through GetDepartmentID.
    ''' </summary>
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox

#Region " CONVERSION MODULE - DOCUMENTS - Source fields: YearFiled, MmddFiled, InstDate, Code, fee (grid), recfee (grid), statefee (grid), management (grid), transfer (grid), FeeNum, Notes table, Qty, Book, Page, Recdatetime (four AM/PM fields), RetNameLine1, RetNameLine2, RetNameLine3, RetNameLine4, RetDate, RetZip5, RetZip4 "
    ''' <summary>
    ''' Both connections must already be open, because ExecuteReader on the source and ExecuteScalar
    ''' on the destination are called on them directly. Neither connection is closed here, so the
    ''' caller keeps ownership of them.
    ''' </summary>
    Public Sub ConvertDocs(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdSrc2 As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim daSrc As New OleDbDataAdapter
        ' select data from source DB, as a dataset
        Dim MyReader As OleDbDataReader
        'establish db connection, source data (from access) extraction, set up data reader
        Dim dt As New DataTable
        cmdSrc.Connection = conSrc
        ' cmdSrc2 shares the source connection but carries the per-row notes query, leaving cmdSrc
        ' bound to the reader that drives the loop.
        cmdSrc2.Connection = conSrc
        cmdDest.Connection = conDest
        'populate dataset from source
        mWarning = False
        Dim iUserID As Integer, iRows As Integer
        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
            Exit Sub
        Else
            Dim sDeptName = cboDepartments.Text
            ' Looked up once before the loop, so every document written in this run gets the same
            ' DeptID.
            Dim iDeptID As Integer = GetDepartmentID(conDest, sDeptName)
            'Get Data #1 - get all documents in Access DB
            Dim sSql As String = "SELECT * FROM none_INSTRUMENTS ORDER BY YearFiled, MmddFiled, FeeNum"
            cmdSrc.CommandText = sSql
            daSrc.SelectCommand = cmdSrc
            daSrc.Fill(dt)
            iRows = dt.Rows.Count
            'load database record into data reader
            MyReader = cmdSrc.ExecuteReader()
            While MyReader.Read()
                ' A fresh list for each row; each entry pairs a destination field name and type
                ' with raw text that the cleaner later converts.
                Dim dirtyFields As New List(Of DirtyFieldData)
                Dim sYear As String = String.Empty
                If Not IsDBNull(MyReader.Item("YearFiled")) Then sYear = Trim(MyReader.Item("YearFiled"))
                Dim sMmdd As String = String.Empty
                If Not IsDBNull(MyReader.Item("MmddFiled")) Then sMmdd = Trim(MyReader.Item("MmddFiled"))
                Dim sDocNumField As String = "FeeNum"
                Dim sDocNum As String = String.Empty
                Dim sDocNumFinal As String = String.Empty
                If Not IsDBNull(MyReader.Item(sDocNumField)) Then
                    sDocNum = Trim(MyReader.Item(sDocNumField))
                    sDocNum = sDocNum.Replace("'", "")
                End If
                ' Each part is left-padded with zeros and then joined: year "1998", MmddFiled
                ' "312" and FeeNum "4521" give "1998" + "0312" + "000004521" =
                ' "19980312000004521", 17 characters.
                sDocNumFinal = String.Concat(sYear.PadLeft(4, "0"), sMmdd.PadLeft(4, "0"), sDocNum.PadLeft(9, "0"))
                ' PadLeft never shortens a value, so the number exceeds 20 characters only when a
                ' part is longer than its pad width; the cut keeps the leftmost 20 characters and
                ' logs the full value first.
                If sDocNumFinal.Length > 20 Then
                    WriteLogEntry(String.Concat(sDocNumFinal, "> truncating doc number"))
                    sDocNumFinal = sDocNumFinal.Substring(0, 20)
                End If
                Dim DocNumberField As New DirtyFieldData()
                DocNumberField.DataType = ConvertedDataType.String
                DocNumberField.FieldName = "DocNumber"
                DocNumberField.SingleValue = sDocNumFinal
                dirtyFields.Add(DocNumberField)
                'DocumentDate from InstDate as txt and then convert
                Dim sDocDateField As String = "InstDate"
                Dim sDocDateString As String = String.Empty
                If Not IsDBNull(MyReader.Item(sDocDateField)) Then sDocDateString = Trim(MyReader.Item(sDocDateField))
                Dim DocDateField As New DirtyFieldData()
                DocDateField.DataType = ConvertedDataType.Date
                DocDateField.FieldName = "DocumentDate"
                DocDateField.SingleValue = sDocDateString
                dirtyFields.Add(DocDateField)
                'RecordDate from DateFiled as txt and then convert
                Dim sRecDateField As String = "DateFiled"
                Dim sRecTimeField As String = "RecTime"
                Dim sDefaultRecDate As String = "1/1/1900"
                Dim sDefaultRecTime As String = "12:00:00 AM"
                Dim sRecDate As String = String.Empty
                ' A null DateFiled falls back to 1/1/1900. DateValue keeps only the date part, and
                ' the result is stored as text in the current culture's format.
                If Not IsDBNull(MyReader.Item(sRecDateField)) Then sRecDate = DateValue(Trim(MyReader.Item(sRecDateField))) Else sRecDate = DateValue(sDefaultRecDate)
                Dim sRecTime As String = String.Empty
                If Not IsDBNull(MyReader.Item(sRecTimeField)) Then
                    ' A RecTime of zero or less is treated the same as a missing time.
                    If MyReader.Item(sRecTimeField) > 0 Then
                        sRecTime = Val(MyReader.Item(sRecTimeField) & "").ToString
                    End If
                End If
                If Not String.IsNullOrEmpty(sRecTime) Then
                    ' The digits are read as h:mm or hh:mm: "930" becomes "9:30" and "1145"
                    ' becomes "11:45". Any other length, such as "45" or "12345", discards the
                    ' time.
                    If sRecTime.Length = 3 Then sRecTime = Strings.Left(sRecTime, 1) & ":" & Strings.Right(sRecTime, 2) Else If sRecTime.Length = 4 Then sRecTime = Strings.Left(sRecTime, 2) & ":" & Strings.Right(sRecTime, 2) Else sRecTime = String.Empty
                End If
                'Recdatetime (four AM/PM fields)
                Dim sAmPm As String = String.Empty
                If Not String.IsNullOrEmpty(sRecTime) Then
                    ' AM/PM is added only when a time survived the step above. A null RecAmpm
                    ' leaves a trailing space, as in "9:30 ", which IsDate then judges below.
                    If Not IsDBNull(MyReader.Item("RecAmpm")) Then sAmPm = Trim(MyReader.Item("RecAmpm"))
                    sRecTime = sRecTime & " " & sAmPm
                End If
                ' The time is kept only if date and time parse together and the date's year lies
                ' between 1753 and the current year; otherwise the date gets midnight. For
                ' example, 3/4/1998 with "9:30 PM" becomes "3/4/1998 9:30 PM", while a time like
                ' "13:75 PM" fails IsDate and yields "3/4/1998 12:00:00 AM".
                If Not String.IsNullOrEmpty(sRecTime) AndAlso IsDate(sRecDate & " " & sRecTime) AndAlso Year(CType(sRecDate, Date)) > 1752 AndAlso Year(CType(sRecDate, Date)) <= Year(Now) Then
                    sRecDate = sRecDate & " " & sRecTime
                Else
                    sRecDate = sRecDate & " " & sDefaultRecTime
                End If
                Dim RecDateField As New DirtyFieldData()
                RecDateField.DataType = ConvertedDataType.Date
                RecDateField.FieldName = "RecordDate"
                RecDateField.SingleValue = sRecDate
                dirtyFields.Add(RecDateField)
                'ReturnTo fields Note: No ReturnTo2 field in Access DB
                Dim sReturnToField As String = "RetNameLine1"
                Dim sReturnTo As String = String.Empty
                If Not String.IsNullOrEmpty(sReturnToField) Then
                    If Not IsDBNull(MyReader.Item(sReturnToField)) Then sReturnTo = Trim(MyReader.Item(sReturnToField))
                    Dim ReturnToField As New DirtyFieldData()
                    ReturnToField.DataType = ConvertedDataType.String
                    ReturnToField.FieldName = "ReturnTo"
                    ReturnToField.SingleValue = sReturnTo
                    dirtyFields.Add(ReturnToField)
                End If
                '    Return address
                'Return address (up to four fields in the access database, but no data to indicate two address lines, thus none used)
                Dim sRetAddressLine2Field As String = "RetNameLine2"
                Dim sRetAddressLine2 As String = String.Empty
                Dim sRetAddressLine3Field As String = "RetNameLine3"
                Dim sRetAddressLine3 As String = String.Empty
                Dim sRetAddressLine4Field As String = "RetNameLine4"
                Dim sRetAddressLine4 As String = String.Empty
                Dim sCity As String = String.Empty
                If Not String.IsNullOrEmpty(sRetAddressLine2Field) Then If Not IsDBNull(MyReader.Item(sRetAddressLine2Field)) Then sRetAddressLine2 = Trim(MyReader.Item(sRetAddressLine2Field))
                If Not String.IsNullOrEmpty(sRetAddressLine3Field) Then If Not IsDBNull(MyReader.Item(sRetAddressLine3Field)) Then sRetAddressLine3 = Trim(MyReader.Item(sRetAddressLine3Field))
                If Not String.IsNullOrEmpty(sRetAddressLine4Field) Then If Not IsDBNull(MyReader.Item(sRetAddressLine4Field)) Then sRetAddressLine4 = Trim(MyReader.Item(sRetAddressLine4Field))
                If Not String.IsNullOrEmpty(sRetAddressLine4) Then
                    sCity = sRetAddressLine4
                Else
                    If Not String.IsNullOrEmpty(sRetAddressLine3) Then
                        sCity = sRetAddressLine3
                        sRetAddressLine3 = String.Empty
                    End If
                End If
                Dim ReturnAdd1Field As New DirtyFieldData()
                ReturnAdd1Field.DataType = ConvertedDataType.String
                ReturnAdd1Field.FieldName = "ReturnAdd1"
                ReturnAdd1Field.SingleValue = sRetAddressLine2
                dirtyFields.Add(ReturnAdd1Field)
                Dim ReturnAdd2Field As New DirtyFieldData()
                ReturnAdd2Field.DataType = ConvertedDataType.String
                ReturnAdd2Field.FieldName = "ReturnAdd2"
                ReturnAdd2Field.SingleValue = sRetAddressLine3
                dirtyFields.Add(ReturnAdd2Field)
                Dim ReturnCityField As New DirtyFieldData()
                ReturnCityField.DataType = ConvertedDataType.String
                ReturnCityField.FieldName = "ReturnCity"
                ReturnCityField.SingleValue = sCity
                dirtyFields.Add(ReturnCityField)
                'Zip
                Dim sZipField As String = "RetZip5"
                Dim sZip As String = String.Empty
                If Not String.IsNullOrEmpty(sZipField) Then If Not IsDBNull(MyReader.Item(sZipField)) Then sZip = Trim(MyReader.Item(sZipField))
                Dim sZip4 As String = String.Empty
                ' The plus-four part is appended only when both parts are non-empty: "12345" and
                ' "6789" give "12345-6789", while an empty RetZip5 drops RetZip4 entirely.
                If Not IsDBNull(MyReader.Item("RetZip4")) Then
                    If Not String.IsNullOrEmpty(sZip) Then
                        sZip4 = Trim(MyReader.Item("RetZip4"))
                        If Not String.IsNullOrEmpty(sZip4) Then
                            sZip = String.Concat(sZip, "-", sZip4)
                        End If
                    End If
                End If
                Dim ReturnZipField As New DirtyFieldData()
                ReturnZipField.DataType = ConvertedDataType.String
                ReturnZipField.FieldName = "ReturnZip"
                ReturnZipField.SingleValue = sZip
                dirtyFields.Add(ReturnZipField)
                'UserID
                Dim sAssignedToField As String = ""
                Dim sAssignedToName As String = String.Empty

                ' With the field name empty, every document gets user 1 and the fixed account
                ' name. Naming a source column here switches to a GetUserID lookup on that
                ' column's value, with the fixed name used when the value is null.
                If Not String.IsNullOrEmpty(sAssignedToField) Then
                    If Not IsDBNull(MyReader.Item(sAssignedToField)) Then sAssignedToName = MyReader.Item(sAssignedToField) & String.Empty Else sAssignedToName = "docupro"
                    iUserID = GetUserID(conDest, sAssignedToName)
                Else
                    sAssignedToName = "docupro"
                    iUserID = 1
                End If
                Dim UserIDField As New DirtyFieldData()
                UserIDField.DataType = ConvertedDataType.Numeric
                UserIDField.FieldName = "UserID"
                UserIDField.SingleValue = CStr(iUserID)
                dirtyFields.Add(UserIDField)
                'Instrument fields
                Dim sInsCodeField As String = "Code"
                Dim sInsCode As String = String.Empty
                ' The code stays as raw text; besides feeding InstrumentCode, it is used after the
                ' document is stored to find or create the matching instrument.
                If Not String.IsNullOrEmpty(sInsCodeField) Then If Not IsDBNull(MyReader.Item(sInsCodeField)) Then sInsCode = Trim(MyReader.Item(sInsCodeField))
                Dim InstrumentCodeField As New DirtyFieldData()
                InstrumentCodeField.DataType = ConvertedDataType.Numeric
                InstrumentCodeField.FieldName = "InstrumentCode"
                InstrumentCodeField.SingleValue = sInsCode
                dirtyFields.Add(InstrumentCodeField)
                Dim sInsNameField As String = ""
                Dim sInsName As String = String.Empty
                If Not String.IsNullOrEmpty(sInsNameField) Then
                    If Not IsDBNull(MyReader.Item(sInsNameField)) Then sInsName = Trim(MyReader.Item(sInsNameField))
                    Dim InstrumentNameField As New DirtyFieldData()
                    InstrumentNameField.DataType = ConvertedDataType.String
                    InstrumentNameField.FieldName = "InstrumentName"
                    InstrumentNameField.SingleValue = sInsName
                    dirtyFields.Add(InstrumentNameField)
                End If
                'No transfer tax in Access Database - default to 0
                Dim sSalePrice As String = String.Empty
                Dim decTransTax As Decimal = 0.00
                Dim SalesField As New DirtyFieldData()
                SalesField.DataType = ConvertedDataType.Numeric
                SalesField.FieldName = "Consideration"
                SalesField.SingleValue = decTransTax
                dirtyFields.Add(SalesField)
                'Notes
                Dim sNtCountField As String = "Notes"
                Dim sNotes As String = String.Empty
                Dim iNoteCount As Integer = 0
                If Not String.IsNullOrEmpty(sNtCountField) Then
                    If Not IsDBNull(MyReader.Item(sNtCountField)) Then iNoteCount = Val(MyReader.Item(sNtCountField) & "")
                End If
                'Code to read multiline memo here using additional SQL connection
                Dim dtInstNotes As New DataTable
                ' Notes are the rows of none_INST_NOTES whose FeeNum matches the current row. The
                ' parameter gets the raw FeeNum value, not the quote-stripped sDocNum used in the
                ' document number.
                sSql = "SELECT Note FROM none_INST_NOTES WHERE FeeNum = ?"
                cmdSrc2.CommandText = sSql
                ' The same command is reused for every row, so its parameters are cleared first;
                ' otherwise a second "?" parameter would be added on each pass.
                cmdSrc2.Parameters.Clear()
                cmdSrc2.Parameters.AddWithValue("?", MyReader.Item(sDocNumField))
                daSrc.SelectCommand = cmdSrc2
                ' dtInstNotes is created anew for each row, so Fill never mixes in notes from
                ' earlier documents. daSrc now points at cmdSrc2 for the rest of the run.
                daSrc.Fill(dtInstNotes)
                Dim drNoteLine As DataRow
                For Each drNoteLine In dtInstNotes.Rows
                    ' Note lines are joined with a line break between them: notes "A" and "B" give
                    ' "A", a newline, then "B", with no leading or trailing break.
                    If Not String.IsNullOrEmpty(sNotes) Then
                        sNotes &= Environment.NewLine
                        sNotes &= drNoteLine.Item("Note")
                    Else
                        sNotes = CStr(drNoteLine.Item("Note"))
                    End If
                Next
                Dim NotesField As New DirtyFieldData()
                NotesField.DataType = ConvertedDataType.String
                NotesField.FieldName = "Notes"
                NotesField.SingleValue = sNotes
                dirtyFields.Add(NotesField)
                'NUM PAGES
                Dim sNumPagesField As String = "Qty"
                Dim iNumPages As Integer = 1
                If Not String.IsNullOrEmpty(sNumPagesField) Then
                    ' Val returns 0 for text that does not start with a number, so such a value
                    ' gives a page count of 0. A null Qty keeps the default of 1.
                    If Not IsDBNull(MyReader.Item(sNumPagesField)) Then iNumPages = Val(MyReader.Item(sNumPagesField) & String.Empty)
                End If
                ' RETURN DATE - This field may need special handling (e.g. special text, or "return to"
                Dim sReturnedDateField As String = "RetDate"
                Dim sReturnedDate As String = String.Empty
                Dim dtReturned As Nullable(Of DateTime) = Nothing
                If Not String.IsNullOrEmpty(sReturnedDateField) Then
                    ' A RetDate that is null or not a date leaves an empty string, which is what
                    ' the cleaner receives for ReturnDate.
                    If Not IsDBNull(MyReader.Item(sReturnedDateField)) Then If IsDate(MyReader.Item(sReturnedDateField)) Then sReturnedDate = DateValue(CType(MyReader.Item(sReturnedDateField), String))
                End If
                Dim ReturnDateField As New DirtyFieldData()
                ReturnDateField.DataType = ConvertedDataType.Date
                ReturnDateField.FieldName = "ReturnDate"
                ReturnDateField.SingleValue = sReturnedDate
                dirtyFields.Add(ReturnDateField)
                ' Clean turns the text entries into the typed values on CleanedUpDocument, and the
                ' document's dates, user, notes, consideration and return fields are read from it.
                ' Page count, instrument code, book, page and fees are taken straight from the
                ' reader instead.
                Dim CleanedDocumentResponse As CleanedUpDocument = DocumentTextCleaner.Clean(dirtyFields)
                UpdateStatus("Converting doc " & sDocNumFinal, False)
                Dim decTotalFees As Decimal = 0.0
                Dim decFee As Decimal = 0.0
                ' Val reads the leading numeric part, so "12.50" gives 12.5 and non-numeric text
                ' gives 0; appending "" keeps Val from receiving a non-string value.
                If Not IsDBNull(MyReader.Item("Fee")) Then decFee = CDec(Val(MyReader.Item("Fee") & ""))
                Dim decRecFee As Decimal = 0.0
                If Not IsDBNull(MyReader.Item("RecFee")) Then decRecFee = CDec(Val(MyReader.Item("RecFee") & ""))
                Dim decStateFee As Decimal = 0.0
                If Not IsDBNull(MyReader.Item("StateFee")) Then decStateFee = CDec(Val(MyReader.Item("StateFee") & ""))
                Dim decMgmtFee As Decimal = 0.0
                If Not IsDBNull(MyReader.Item("Management")) Then decMgmtFee = CDec(Val(MyReader.Item("Management") & ""))
                Dim decTransfer As Decimal = 0.0
                If Not IsDBNull(MyReader.Item("Transfer")) Then decTransfer = CDec(Val(MyReader.Item("Transfer") & ""))
                ' For example, fees of 10, 5, 0, 0 and 2.5 give a total of 17.5, and that total
                ' alone decides whether any receipt records are written.
                decTotalFees = decFee + decRecFee + decStateFee + decTransfer + decMgmtFee
                Dim iReceiptID As Integer = 0
                Dim sReceiptNumber As String = String.Empty
                'Only generate a receipt if a fee was present
                If decTotalFees > 0 Then 'decTotalFees may equal zero, therefore skip receipt creation
                    'write receipt to create parent receipt form
                    Dim iNewReceiptCount = GetReceiptCount(conDest) + 1
                    sReceiptNumber = "CO" & iNewReceiptCount.ToString.PadLeft(6, "0")
                    Dim docReceipt = New Receipt() With {.ReceiptNumber = sReceiptNumber, .ReceiptDateTime = CleanedDocumentResponse.RecordDateTime, .Memo = String.Empty, .CustomeriD = 0, .CustomerName = String.Empty, .Amount = decTotalFees}
                    ConversionStorage.DataController.receipt.StoreReceipt(docReceipt)
                    sSql = "SELECT IDENT_CURRENT('Receipts')"
                    cmdDest.CommandText = sSql
                    ' IDENT_CURRENT returns the last identity generated for Receipts, which is
                    ' taken as the receipt just stored. Val turns a null result into 0, which is
                    ' also the ReceiptID a fee-less document keeps.
                    iReceiptID = Val(cmdDest.ExecuteScalar & "") 'IDENT_CURRENT - retrieves ID from created receipt
                End If
                'write document to create parent doc
                'Defaults for converting date fields into document pro values (timestamps)
                Dim dtTimestampCreation As DateTime = DateTime.Now.Date + DateTime.Now.TimeOfDay
                Dim dtTimestampModified As DateTime = DateTime.Now.Date + DateTime.Now.TimeOfDay
                Dim iModifiedCount As Integer = 0
                'write documents
                Dim documents As New List(Of Document)
                Dim docDocument As Document = New Document With {
                    .DocNum = CleanedDocumentResponse.DocNumber,
                    .DocDate = CleanedDocumentResponse.DocDate,
                    .RecDateTime = CleanedDocumentResponse.RecordDateTime,
                    .DeptID = iDeptID,
                    .Consideration = CleanedDocumentResponse.Consideration,
                    .Notes = CleanedDocumentResponse.Notes,
                    .CreatorID = CleanedDocumentResponse.UserID,
                    .DateCreated = dtTimestampCreation,
                    .DateModified = dtTimestampModified,
                    .DateReturned = CleanedDocumentResponse.ReturnDate,
                    .DateValidated = Nothing,
                    .Pages = iNumPages,
                    .CustID = 0,
                    .UCCDesc = String.Empty,
                    .ReturnTo = CleanedDocumentResponse.ReturnTo,
                    .ReturnAddress1 = CleanedDocumentResponse.ReturnAdd1,
                    .ReturnAddress2 = CleanedDocumentResponse.ReturnAdd2,
                    .ReturnCity = CleanedDocumentResponse.ReturnCity,
                    .ReturnState = String.Empty,
                    .ReturnZip = CleanedDocumentResponse.ReturnZip,
                    .FileNumber = String.Empty,
                    .OldDocNumber = String.Empty,
                    .Paid = 0D,
                    .eVendorID = 0,
                    .ReceivedFrom = String.Empty,
                    .TitleNumber = String.Empty,
                    .ReleasedBy = String.Empty,
                    .ReceiptID = iReceiptID
                    }
                documents.Add(docDocument)
                ' A failed store is logged rather than rethrown, and the run goes on with the next
                ' row, so nothing is linked to another document.
                Try
                    ConversionStorage.DataController.Documents.StoreDocument(docDocument)
                Catch ex As Exception
                    WriteLogEntry(String.Concat(sDocNumFinal, "> exception occurred writing document: ", ex.Message))
                    Continue While
                End Try
                ' The document ID is read the same way as the receipt ID. The event logs, the
                ' instrument link, the receipt item and the transactions all use it.
                Dim iDocumentID As Integer = 0
                sSql = "SELECT IDENT_CURRENT('Documents')"
                cmdDest.CommandText = sSql
                iDocumentID = Val(cmdDest.ExecuteScalar() & "")
                'Write Eventlogs
                Dim lstEventLogs As New List(Of EventLog)
                Dim Converted As New EventLog With {
                    .Title = "Converted",
                    .Details = "Document " & sDocNumFinal & " was converted into Document Pro.",
                    .ItemType = 2,
                    .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString()),
                    .UserID = 1,
                    .ItemID = iDocumentID,
                    .WorkStation = GetMachineName()
                }
                lstEventLogs.Add(Converted)
                Dim Created As New EventLog With {
                    .Title = "Created",
                    .Details = "Document " & sDocNumFinal & " created.",
                    .ItemType = 2,
                    .EventDateTime = dtTimestampCreation,
                    .ItemID = iDocumentID,
                    .UserID = 1,
                    .WorkStation = GetMachineName()
                }
                lstEventLogs.Add(Created)
                'Write modified eventlogs if they exist
                If iModifiedCount > 0 Then
                    Dim Modified As New EventLog With {
                            .Title = "Modified",
                            .Details = "Document " & sDocNumFinal & " was modified.",
                            .ItemType = 2,
                            .EventDateTime = dtTimestampCreation,
                            .ItemID = iDocumentID,
                            .UserID = 1,
                            .WorkStation = String.Empty
                    }
                    lstEventLogs.Add(Modified)
                End If
                ConversionStorage.DataController.EventLogProvider.StoreEventLogs(lstEventLogs)
                ' A result of 0 means no instrument has this code. The new instrument uses the
                ' code as both name and code and is looked up again to obtain its ID.
                Dim iInstrumentID As Integer = GetInstIDByCode(conDest, sInsCode)
                If iInstrumentID = 0 Then
                    'add instrument
                    Dim docInstrument = New Instrument() With {.Name = sInsCode, .Code = sInsCode, .BookTypeID = 0, .Party1 = String.Empty, .Party2 = String.Empty}
                    ConversionStorage.DataController.Instruments.StoreInstrument(docInstrument)
                    iInstrumentID = GetInstIDByCode(conDest, sInsCode)
                    WriteLogEntry(String.Concat(sDocNumFinal, "> Instrument not found. Added new instrument using code ", sInsCode, " for the name and code fields."))
                End If
                Dim sBook As String = String.Empty
                Dim sPage As String = String.Empty
                If Not IsDBNull(MyReader.Item("Book")) Then sBook = Trim(MyReader.Item("Book"))
                If Not IsDBNull(MyReader.Item("Page")) Then sPage = Trim(MyReader.Item("Page"))
                ' Book and page from the source row are stored on the document-instrument link
                ' rather than on the document.
                Dim documentInstrument = New DocumentInstrument() With {.DocumentId = iDocumentID, .InstrumentId = iInstrumentID, .Book = sBook, .Page = sPage}
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(documentInstrument)
                'Only generate a receipt item and transactions if a fee was present
                If decTotalFees > 0 Then 'decTotalFees may equal zero, therefore skip receipt creation
                    'write receipt items 
                    Dim receiptItems As New List(Of ReceiptItem)
                    ' One receipt item per document carries the whole fee total against the
                    ' document and its instrument.
                    Dim receiptItem = New ReceiptItem() With {.ReceiptID = iReceiptID, .DocID = iDocumentID, .InstrumentID = iInstrumentID, .ChargeTotal = decTotalFees}
                    receiptItems.Add(receiptItem)
                    ConversionStorage.DataController.receiptitem.StoreReceiptItems(receiptItems)
                    sSql = "SELECT IDENT_CURRENT('ReceiptItems')"
                    cmdDest.CommandText = sSql
                    Dim iReceiptItemID As Integer = CInt(cmdDest.ExecuteScalar())
                    'write transactions
                    Dim transactions As New List(Of Transaction)
                    ' A Charge of minus the total on account 1 and a Cash payment of plus the
                    ' total on account 0 balance to zero: a total of 17.5 gives -17.5 and 17.5.
                    Dim transaction = New Transaction() With {.ReceiptID = iReceiptID, .ReceiptItemID = iReceiptItemID, .DocID = iDocumentID, .AccountID = 1, .Amount = decTotalFees * -1, .PaymentType = "Charge"}
                    transactions.Add(transaction)
                    transaction = New Transaction() With {.ReceiptID = iReceiptID, .ReceiptItemID = iReceiptItemID, .DocID = iDocumentID, .AccountID = 0, .Amount = decTotalFees, .PaymentType = "Cash"}
                    transactions.Add(transaction)
                    ConversionStorage.DataController.transaction.StoreTransactions(transactions)
                End If
                ' Lets the form repaint and show the UpdateStatus text between rows, since the
                ' whole loop runs on the UI thread.
                Application.DoEvents()
            End While

            ' The reader is closed after the last row, while both connections stay open for the
            ' caller.
            MyReader.Close()
            cmdSrc.Dispose()
            cmdDest.Dispose()
        End If
    End Sub

#End Region

End Class
