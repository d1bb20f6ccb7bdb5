Option Strict Off
Option Explicit On

Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Methods"

    '-----------------------------------------------------------------------------
    ' Reconverts legal description, criteria are:
    ' YearFiled, MmddFiled, and FeeNum
    Public Sub ReconvertLegals(ByVal conSrc As OleDbConnection, _
                        ByVal conDest As SqlClient.SqlConnection)

        ' Each joined name record row is converted on its own into up to fifteen Legal records for
        ' one document. The row's fifteen name positions are sorted by type: types 5 and 9 start a
        ' new legal, types 6 and 0 add text to the legal started most recently, and any other type
        ' adds nothing.
        Dim cmdSrc As New OleDbCommand
        ' Bound to conDest below and released together with the source command once the loop has
        ' finished.
        Dim cmdDest As New SqlClient.SqlCommand
        ' Used only to fill dtSrc, so that the number of joined rows is known before the reader
        ' starts. The rows themselves are consumed through rdrSrc.
        Dim daSrc As New OleDbDataAdapter
        ' Forward-only reader over the joined query. Each Read supplies one name record row
        ' together with the matching instrument's YearFiled and MmddFiled.
        Dim rdrSrc As OleDbDataReader
        ' Holds a full in-memory copy of the joined rows, but only its Rows.Count is read, into
        ' intRowCount.
        Dim dtSrc As New DataTable

        'Initialize objects
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' Cleared at the start of each run and set only when the run stops for lack of a
        ' department.
        mWarning = False

        Dim intDeptID As Integer
        Dim intRowCount As Integer
        Dim intI As Integer
        Dim strDepartment As String
        Dim strSQL As String
        Dim dateDocRecorded As Date
        Dim intLegalSort As Integer
        Dim strFullFileNumber As String
        ' strNamesN is the continuation for slot N. It collects the text of every type 6 or 0
        ' value read while slot N was the latest opened legal, in column order.
        Dim strNames0, strNames1, strNames2, strNames3, strNames4, _
            strNames5, strNames6, strNames7, strNames8, strNames9, _
            strNames10, strNames11, strNames12, strNames13, strNames14 As String
        ' strLegalsN holds the text of the type 5 or 9 value that opened slot N. Whether
        ' strLegalsN is empty is the only test of whether slot N is in use. Declaring 4 before 3
        ' here has no effect.
        Dim strLegals0, strLegals1, strLegals2, strLegals4, strLegals3, _
            strLegals5, strLegals6, strLegals7, strLegals8, strLegals9, _
            strLegals10, strLegals11, strLegals12, strLegals13, strLegals14 As String
        ' Key of the destination document for the current row, as returned by GetDocID. A value of
        ' zero or less sends the row to the log instead of storing legals.
        Dim intDocumentID As Integer
        ' Runs from 1 to 15, one pass per name position of the current row, and supplies the digit
        ' in the NameN and NameTypeN column names.
        Dim intNameCounter As Integer
        ' Holds NameN for every position except the tenth, where it holds Names0. It is the only
        ' variable used to read the text of a position.
        Dim strNameCounter As String
        ' At position 10 this still names NameType10, but the branch for that position reads the
        ' type column by a literal name instead.
        Dim strNameTypeCounter As String
        Dim strCriteria As String
        ' One Legal object per slot. Each is created with New only when its slot holds text, so an
        ' object already handed to StoreLegals for an earlier row is never changed by a later one.
        Dim legal0, legal1, legal2, legal3, legal4, legal5, _
            legal6, legal7, legal8, legal9, legal10, _
            legal11, legal12, legal13, legal14 As Legal
        ' Replaced with a fresh list for every row that has a document, so each call to
        ' StoreLegals receives the legals of that one row only.
        Dim lstLegals As List(Of Legal)
        ' Trimmed text of the instrument's YearFiled and MmddFiled and of the name record's
        ' FeeNum. The zero-padded forms exist only inside strFullFileNumber.
        Dim strYearFiled As String
        Dim strMmddFiled As String
        ' Stays empty only if FeeNum is null, which the query's filter rules out. After trimming
        ' and apostrophe removal it may still be shorter than nine characters, and is then padded.
        Dim strFeeNum As String


        'Prompt for department if none chosen
        If cboDepartments.Text = "" Then

            ' Shown only when the combo box text is empty. The message box is modal, so the method
            ' waits here until it is dismissed, then returns before any source query runs.
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
            Exit Sub

        Else
            ' The combo box text is used as it stands, without trimming, as the department name
            ' for the lookup below.
            strDepartment = cboDepartments.Text

        End If
        ' Resolved against conDest from that name. The lookup happens before the source query
        ' runs, so if this call throws, no source row is read.
        intDeptID = modConversion.GetDepartmentID(conDest, strDepartment)


        ' The inner join keeps only name records that have an instrument with the same DateFiled
        ' and FeeNum, and YearFiled and MmddFiled are taken from that instrument. The FeeNum <> ''
        ' test also excludes null fee numbers, because a comparison with NULL is never true. If
        ' more than one instrument matches, the name record is read once per match.
        strSQL = "SELECT none_INST_NAMES.*, YearFiled, MmddFiled" & _
                " FROM none_INST_NAMES" & _
                " INNER JOIN none_INSTRUMENTS" & _
                " ON none_INST_NAMES.DateFiled = none_INSTRUMENTS.DateFiled" & _
                " AND none_INST_NAMES.FeeNum = none_INSTRUMENTS.FeeNum" & _
                " WHERE none_INST_NAMES.FeeNum <> ''" & _
                " ORDER BY none_INST_NAMES.FeeNum"

        ' The command keeps this text for both executions that follow. The query has no parameters
        ' and does not depend on the chosen department, so every run reads the same rows.
        cmdSrc.CommandText = strSQL

        ' The same command runs twice. Fill loads every row into dtSrc to get the count, and
        ' ExecuteReader below runs the query again to stream rows for the loop. Any change to
        ' strSQL affects both.
        daSrc.SelectCommand = cmdSrc
        ' Fill opens conSrc itself when it is closed and closes it again afterwards. ExecuteReader
        ' below needs an open connection, so conSrc has to be open already when this method is
        ' called.
        daSrc.Fill(dtSrc)
        ' Counts joined rows, not name records. A name record matched by two instruments is
        ' counted twice.
        intRowCount = dtSrc.Rows.Count

        ' The reader holds conSrc until it is closed after the loop. The document lookup inside
        ' the loop goes through conDest, not through the connection this reader holds.
        rdrSrc = cmdSrc.ExecuteReader

        ' Each pass handles one joined row from start to finish: date check, file number, document
        ' lookup, slot sorting, then storage or a log entry. With no rows, the body never runs and
        ' nothing is stored or logged.
        Do While rdrSrc.Read

            'Doc Recorded (date)
            dateDocRecorded = rdrSrc("DateFiled")

            ' Years before 1753 fall below the range of the SQL Server datetime type. Years after
            ' the current one get the same substitute, 1 January 1900, and the row is still
            ' processed rather than skipped.
            If Year(dateDocRecorded) < 1753 Or Year(dateDocRecorded) > Year(Now) Or IsDate(dateDocRecorded) = False Then
                ' After this line every row's year lies between 1753 and the current year, so the
                ' later test for a year above 1752 always passes and only the document lookup
                ' decides whether legals are stored. A DateFiled in 1700 is looked up as 1 January
                ' 1900.
                dateDocRecorded = DateValue("1/1/1900")
            End If

            'Legal sort
            intLegalSort = 0

            'Various Part Fields from Legal description
            strCriteria = String.Empty
            ' Rebuilt for every row before the lookup. GetDocID receives it together with
            ' dateDocRecorded, which may already be the 1900 substitute.
            strFullFileNumber = String.Empty

            ' All fifteen slots and their continuations are reset for every row, so nothing
            ' carries over from one name record to the next. Two rows for the same document each
            ' build their own list, with LegalSort starting again at 1.
            strLegals0 = String.Empty
            strLegals1 = String.Empty
            strLegals2 = String.Empty
            strLegals3 = String.Empty
            strLegals4 = String.Empty
            strLegals5 = String.Empty
            strLegals6 = String.Empty
            strLegals7 = String.Empty
            strLegals8 = String.Empty
            strLegals9 = String.Empty
            strLegals10 = String.Empty
            strLegals11 = String.Empty
            strLegals12 = String.Empty
            strLegals13 = String.Empty
            strLegals14 = String.Empty

            ' strNamesN grows only through type 6 or 0 text and is read once, when slot N becomes
            ' a Legal. Text is appended only to a slot that already holds a legal, so a
            ' continuation never exists without its slot.
            strNames0 = String.Empty
            strNames1 = String.Empty
            strNames2 = String.Empty
            strNames3 = String.Empty
            strNames4 = String.Empty
            strNames5 = String.Empty
            strNames6 = String.Empty
            strNames7 = String.Empty
            strNames8 = String.Empty
            strNames9 = String.Empty
            strNames10 = String.Empty
            strNames11 = String.Empty
            strNames12 = String.Empty
            strNames13 = String.Empty
            strNames14 = String.Empty

            ' Reset before the null test, so a null in this row cannot leave the previous row's
            ' value in place. The same holds for the month-day and fee number below.
            strYearFiled = String.Empty
            ' A null YearFiled or MmddFiled stays an empty string, which the padding below turns
            ' into "0000".
            If IsDBNull(rdrSrc("YearFiled")) = False Then
                ' Because Option Strict is off, the column value is converted to a string
                ' implicitly before Trim. Trim removes leading and trailing spaces, so " 1998 "
                ' pads as "1998".
                strYearFiled = Trim(rdrSrc("YearFiled"))
            End If

            strMmddFiled = String.Empty
            If IsDBNull(rdrSrc("MmddFiled")) = False Then
                ' A month-day stored without its leading zero, such as "315", becomes "0315" in
                ' the file number, the same result as a stored "0315".
                strMmddFiled = Trim(rdrSrc("MmddFiled"))
            End If

            strFeeNum = String.Empty
            If IsDBNull(rdrSrc("FeeNum")) = False Then
                ' The WHERE clause drops null fee numbers, so this branch runs for every row read.
                strFeeNum = Trim(rdrSrc("FeeNum"))
                ' Apostrophes are removed before padding. "12'34" becomes "1234", which appears as
                ' "000001234" in the file number and as "1234" in the log text.
                strFeeNum = strFeeNum.Replace("'", "")
            End If

            ' Builds the 17-character file number from a 4-digit year, a 4-digit month-day and a
            ' 9-digit fee number, each left-padded with zeros. YearFiled "1998", MmddFiled "315"
            ' and FeeNum "1234" give "19980315000001234". PadLeft never shortens a value, so a
            ' part longer than its width makes the whole number longer and shifts the parts after
            ' it.
            strFullFileNumber = strYearFiled.PadLeft(4, "0"c) & _
                strMmddFiled.PadLeft(4, "0"c) & strFeeNum.PadLeft(9, "0"c)

            'Get DocID
            intDocumentID = modConversion.GetDocID(conDest, strFullFileNumber, dateDocRecorded)

            'Legal:Only searches for criteria of Record Date and FeeNum 
            'Note: Added confirmation of year greater than 1752
            ' A name record whose document is not in the destination stores no legals; it is logged.
            If IsDate(dateDocRecorded) = True AndAlso Year(dateDocRecorded) > 1752 AndAlso intDocumentID > 0 Then

                ' Positions are read in column order, 1 to 15, and that order decides the result.
                ' For example, Name1 "LOT 4" type 5, Name2 "BLK 2" type 0, Name3 "PARCEL A" type 9
                ' and Name4 "REV" type 6 give two legals: "LOT 4 BLK 2" with LegalSort 1 and
                ' "PARCEL A REV" with LegalSort 2. Reordering the same values across the columns
                ' gives different legals.
                For intNameCounter = 1 To 15

                    ' Builds the column names for the position: "Name1" with "NameType1" up to
                    ' "Name15" with "NameType15", except at position 10. The reader looks columns
                    ' up by these names, so a missing source column raises an error when its
                    ' position is read.
                    strNameCounter = "Name" & intNameCounter.ToString
                    strNameTypeCounter = "NameType" & intNameCounter.ToString

                    ' The tenth position is the exception. Its text comes from the Names0 column
                    ' while its type still comes from NameType10, so the column name cannot be
                    ' built from the counter here. As at the other positions, both the text and
                    ' its type must be non-null.
                    If intNameCounter = 10 Then
                        strNameCounter = "Names0"

                        If IsDBNull(rdrSrc(strNameCounter)) = False AndAlso IsDBNull(rdrSrc("NameType10")) = False Then

                            ' With Option Strict off, this comparison is late-bound. The type
                            ' column can hold the code as text or as a number and still match the
                            ' string cases below.
                            Select Case rdrSrc.Item("NameType10")

                                ' Type 5 takes the first empty slot from 0 to 14. When all fifteen
                                ' are filled, no branch matches and the value is dropped without a
                                ' log entry.
                                Case "5"

                                    'Notes --> Grantor, Short Legal Description, Short Legal
                                    If String.IsNullOrEmpty(strLegals0) = True Then
                                        ' An empty-string value leaves the slot counted as empty.
                                        ' The next type 5 or 9 value then lands in the same slot,
                                        ' and any type 6 or 0 text read in between goes onto the
                                        ' previous legal, or is dropped if there is none.
                                        strLegals0 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals1) = True Then
                                        ' Reached only when slot 0 already holds text, so this
                                        ' value becomes the second legal of the row. Each ElseIf
                                        ' below likewise needs every lower slot to be non-empty,
                                        ' so the chain always picks the lowest free slot.
                                        strLegals1 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals2) = True Then
                                        strLegals2 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals3) = True Then
                                        strLegals3 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals4) = True Then
                                        strLegals4 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals5) = True Then
                                        strLegals5 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals6) = True Then
                                        strLegals6 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals7) = True Then
                                        strLegals7 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals8) = True Then
                                        strLegals8 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals9) = True Then
                                        ' At the tenth position at most nine earlier positions can
                                        ' have opened slots, so the value lands in slot 9 at the
                                        ' highest.
                                        strLegals9 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals10) = True Then
                                        strLegals10 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals11) = True Then
                                        strLegals11 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals12) = True Then
                                        strLegals12 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals13) = True Then
                                        strLegals13 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals14) = True Then
                                        strLegals14 = rdrSrc(strNameCounter)

                                    End If

                                ' A type 6 value goes onto the continuation of the
                                ' highest-numbered slot that already holds legal text. Slots fill
                                ' from 0 upward, so that slot is the legal opened last. If no type
                                ' 5 or 9 value has come earlier in this row, every slot is empty,
                                ' no branch matches, and the text is dropped.
                                Case "6"
                                    'Notes --< Lot Line Change Legal
                                    If String.IsNullOrEmpty(strLegals14) = False Then
                                        ' Each appended piece starts with a space. The
                                        ' continuation therefore begins with one and can later be
                                        ' joined straight onto the legal text without adding a
                                        ' separator.
                                        strNames14 = strNames14 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals13) = False Then
                                        ' Tested from slot 14 down. With "LOT 4" in slot 0 and
                                        ' "PARCEL A" in slot 1, this value joins slot 1's
                                        ' continuation, and "LOT 4" receives nothing more.
                                        strNames13 = strNames13 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals12) = False Then
                                        strNames12 = strNames12 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals11) = False Then
                                        strNames11 = strNames11 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals10) = False Then
                                        strNames10 = strNames10 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals9) = False Then
                                        strNames9 = strNames9 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals8) = False Then
                                        strNames8 = strNames8 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals7) = False Then
                                        strNames7 = strNames7 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals6) = False Then
                                        strNames6 = strNames6 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals5) = False Then
                                        strNames5 = strNames5 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals4) = False Then
                                        strNames4 = strNames4 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals3) = False Then
                                        strNames3 = strNames3 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals2) = False Then
                                        strNames2 = strNames2 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals1) = False Then
                                        strNames1 = strNames1 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals0) = False Then
                                        ' Continuations from several positions build up in column
                                        ' order. A type 0 "BLK 2" at position 9 and a type 6 "REV"
                                        ' at position 10 give strNames0 " BLK 2 REV" when slot 0
                                        ' is the only legal.
                                        strNames0 = strNames0 & " " & rdrSrc.Item(strNameCounter)

                                    End If

                                ' Type 9 fills slots exactly as type 5 does. The two types share
                                ' one sequence of fifteen slots, so mixing them never allows more
                                ' than fifteen legals.
                                Case "9"
                                    'Notes --> Lot Line Grantee + Lot Line Grantor
                                    If String.IsNullOrEmpty(strLegals0) = True Then
                                        ' Type 9 and type 5 values share one numbering. A type 5
                                        ' at position 1 and a type 9 at position 2 fill slots 0
                                        ' and 1, giving LegalSort 1 and 2.
                                        strLegals0 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals1) = True Then
                                        strLegals1 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals2) = True Then
                                        strLegals2 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals3) = True Then
                                        strLegals3 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals4) = True Then
                                        strLegals4 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals5) = True Then
                                        strLegals5 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals6) = True Then
                                        strLegals6 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals7) = True Then
                                        strLegals7 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals8) = True Then
                                        strLegals8 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals9) = True Then
                                        strLegals9 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals10) = True Then
                                        strLegals10 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals11) = True Then
                                        strLegals11 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals12) = True Then
                                        strLegals12 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals13) = True Then
                                        strLegals13 = rdrSrc(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals14) = True Then
                                        strLegals14 = rdrSrc(strNameCounter)

                                    End If

                                ' Type 0 is appended the same way as type 6: onto the latest
                                ' opened legal, and dropped when none is open yet.
                                Case "0"
                                    'Notes --> General Legal Description
                                    If String.IsNullOrEmpty(strLegals14) = False Then
                                        ' Same downward search as type 6, so a type 0 value and a
                                        ' type 6 value read one after another end up in the same
                                        ' continuation.
                                        strNames14 = strNames14 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals13) = False Then
                                        strNames13 = strNames13 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals12) = False Then
                                        strNames12 = strNames12 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals11) = False Then
                                        strNames11 = strNames11 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals10) = False Then
                                        strNames10 = strNames10 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals9) = False Then
                                        strNames9 = strNames9 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals8) = False Then
                                        strNames8 = strNames8 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals7) = False Then
                                        strNames7 = strNames7 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals6) = False Then
                                        strNames6 = strNames6 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals5) = False Then
                                        strNames5 = strNames5 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals4) = False Then
                                        strNames4 = strNames4 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals3) = False Then
                                        strNames3 = strNames3 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals2) = False Then
                                        strNames2 = strNames2 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals1) = False Then
                                        strNames1 = strNames1 & " " & rdrSrc.Item(strNameCounter)

                                    ElseIf String.IsNullOrEmpty(strLegals0) = False Then
                                        strNames0 = strNames0 & " " & rdrSrc.Item(strNameCounter)

                                    End If

                            End Select

                        End If

                    Else
                        ' Both the text and its type must be non-null. A position where either one
                        ' is null adds nothing to any slot.
                        If IsDBNull(rdrSrc(strNameCounter)) = False Then
                            If IsDBNull(rdrSrc(strNameTypeCounter)) = False Then

                                ' NameTypeN pairs with NameN by the same digit; for example, Name7
                                ' is sorted by NameType7. The comparison is late-bound, as in the
                                ' position 10 branch.
                                Select Case rdrSrc(strNameTypeCounter)

                                    ' The four cases here repeat the position 10 branches, with
                                    ' strNameCounter naming NameN. A change to the rule for any
                                    ' type has to be made in both places, or position 10 will be
                                    ' sorted differently from the rest.
                                    Case "5"

                                        'Notes --> Grantor, Short Legal Description, Short Legal
                                        If String.IsNullOrEmpty(strLegals0) = True Then
                                            ' The value is stored untrimmed. "LOT 4 " followed by
                                            ' a continuation "BLK 2" ends as "LOT 4  BLK 2", with
                                            ' two spaces.
                                            strLegals0 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals1) = True Then
                                            ' A value made only of spaces is not empty for
                                            ' IsNullOrEmpty, so it takes a slot and becomes a
                                            ' legal whose Notes looks blank.
                                            strLegals1 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals2) = True Then
                                            strLegals2 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals3) = True Then
                                            strLegals3 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals4) = True Then
                                            strLegals4 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals5) = True Then
                                            strLegals5 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals6) = True Then
                                            strLegals6 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals7) = True Then
                                            strLegals7 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals8) = True Then
                                            strLegals8 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals9) = True Then
                                            strLegals9 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals10) = True Then
                                            strLegals10 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals11) = True Then
                                            strLegals11 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals12) = True Then
                                            strLegals12 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals13) = True Then
                                            strLegals13 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals14) = True Then
                                            ' Slot 14 is filled only when all fifteen positions
                                            ' open legals, and then this value comes from position
                                            ' 15.
                                            strLegals14 = rdrSrc(strNameCounter)

                                        End If

                                    ' A type 6 value at position 1 is never kept, because no slot
                                    ' can be open before the first position is read.
                                    Case "6"
                                        'Notes --< Lot Line Change Legal
                                        If String.IsNullOrEmpty(strLegals14) = False Then
                                            ' Tested from the top slot down, so the text goes to
                                            ' the most recently opened legal. With slots 0 to 2
                                            ' filled, it is appended to strNames2.
                                            strNames14 = strNames14 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals13) = False Then
                                            strNames13 = strNames13 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals12) = False Then
                                            strNames12 = strNames12 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals11) = False Then
                                            strNames11 = strNames11 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals10) = False Then
                                            strNames10 = strNames10 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals9) = False Then
                                            strNames9 = strNames9 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals8) = False Then
                                            strNames8 = strNames8 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals7) = False Then
                                            strNames7 = strNames7 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals6) = False Then
                                            strNames6 = strNames6 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals5) = False Then
                                            strNames5 = strNames5 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals4) = False Then
                                            strNames4 = strNames4 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals3) = False Then
                                            strNames3 = strNames3 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals2) = False Then
                                            strNames2 = strNames2 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals1) = False Then
                                            strNames1 = strNames1 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals0) = False Then
                                            strNames0 = strNames0 & " " & rdrSrc.Item(strNameCounter)

                                        End If

                                    Case "9"
                                        'Notes --> Lot Line Grantee + Lot Line Grantor
                                        If String.IsNullOrEmpty(strLegals0) = True Then
                                            strLegals0 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals1) = True Then
                                            strLegals1 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals2) = True Then
                                            ' With slots 0 and 1 taken by type 5 values at
                                            ' positions 1 and 3, a type 9 value at position 5 is
                                            ' stored here in slot 2 and later gets LegalSort 3.
                                            strLegals2 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals3) = True Then
                                            strLegals3 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals4) = True Then
                                            strLegals4 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals5) = True Then
                                            strLegals5 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals6) = True Then
                                            strLegals6 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals7) = True Then
                                            strLegals7 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals8) = True Then
                                            strLegals8 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals9) = True Then
                                            strLegals9 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals10) = True Then
                                            strLegals10 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals11) = True Then
                                            strLegals11 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals12) = True Then
                                            strLegals12 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals13) = True Then
                                            strLegals13 = rdrSrc(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals14) = True Then
                                            strLegals14 = rdrSrc(strNameCounter)

                                        End If

                                    ' Type 0 text follows the same downward search as type 6, so
                                    ' one continuation may mix both types in the order of their
                                    ' columns.
                                    Case "0"
                                        'Notes --> General Legal Description
                                        If String.IsNullOrEmpty(strLegals14) = False Then
                                            strNames14 = strNames14 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals13) = False Then
                                            strNames13 = strNames13 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals12) = False Then
                                            strNames12 = strNames12 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals11) = False Then
                                            strNames11 = strNames11 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals10) = False Then
                                            strNames10 = strNames10 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals9) = False Then
                                            strNames9 = strNames9 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals8) = False Then
                                            strNames8 = strNames8 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals7) = False Then
                                            strNames7 = strNames7 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals6) = False Then
                                            strNames6 = strNames6 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals5) = False Then
                                            strNames5 = strNames5 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals4) = False Then
                                            strNames4 = strNames4 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals3) = False Then
                                            strNames3 = strNames3 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals2) = False Then
                                            strNames2 = strNames2 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals1) = False Then
                                            strNames1 = strNames1 & " " & rdrSrc.Item(strNameCounter)

                                        ElseIf String.IsNullOrEmpty(strLegals0) = False Then
                                            strNames0 = strNames0 & " " & rdrSrc.Item(strNameCounter)

                                        End If

                                End Select

                            End If

                        End If

                    End If

                Next

                ' Status is reported once per name record row, after its positions are sorted and
                ' before its legals are stored.
                UpdateStatus("Converting legals for doc " & strFullFileNumber, False)

                'Cleanup
                lstLegals = New List(Of Legal)

                'Legals
                If String.IsNullOrEmpty(strLegals0) = False Then

                    ' A continuation belongs only to the legal in the same slot. strNames0 already
                    ' starts with a space, so "LOT 4" and " BLK 2" join as "LOT 4 BLK 2". An empty
                    ' continuation leaves the legal text unchanged.
                    strLegals0 = strLegals0 & strNames0

                    ' A new object for each row that fills this slot, so a Legal already in an
                    ' earlier row's list is not changed by this one.
                    legal0 = New Legal
                    ' Every legal of the row gets the same DocID from the lookup above, which
                    ' reaches this point only when it is greater than zero.
                    legal0.DocID = intDocumentID
                    legal0.Notes = strLegals0
                    ' LegalSort is the slot number plus one, giving a range of 1 to 15. Slots fill
                    ' without gaps, so a row's stored legals are numbered 1, 2, 3 and so on, in
                    ' the order their type 5 or 9 values appeared in the name columns.
                    legal0.LegalSort = 1
                    ' Only Notes carries converted text. Every structured field is set to an empty
                    ' string or zero for each legal this method builds.
                    legal0.Legal = String.Empty
                    legal0.Block = String.Empty
                    legal0.Lot = String.Empty
                    legal0.CityID = 0
                    legal0.SubdivisionID = 0
                    legal0.LegalCompare = 0
                    legal0.Page = 0
                    legal0.SurveyName = String.Empty
                    legal0.AbstractNumber = 0
                    legal0.Twp = String.Empty
                    legal0.Rge = String.Empty
                    legal0.Sec = String.Empty
                    legal0.Custom1 = String.Empty
                    legal0.Custom2 = String.Empty
                    legal0.Custom3 = String.Empty
                    ' Added in slot order, so the list's order matches LegalSort.
                    lstLegals.Add(legal0)

                End If

                ' Each slot is checked on its own. Slots fill without gaps, so after the first
                ' empty slot every later test fails.
                If String.IsNullOrEmpty(strLegals1) = False Then

                    ' strNames1 holds any type 6 or 0 text read while slot 1 was the latest legal.
                    ' Text read after slot 2 opened went to strNames2 instead.
                    strLegals1 = strLegals1 & strNames1

                    legal1 = New Legal
                    legal1.DocID = intDocumentID
                    legal1.Notes = strLegals1
                    ' Slot 1 is always the second legal opened in the row, whichever column it
                    ' came from.
                    legal1.LegalSort = 2
                    legal1.Legal = String.Empty
                    legal1.Block = String.Empty
                    legal1.Lot = String.Empty
                    legal1.CityID = 0
                    legal1.SubdivisionID = 0
                    legal1.LegalCompare = 0
                    legal1.Page = 0
                    legal1.SurveyName = String.Empty
                    legal1.AbstractNumber = 0
                    legal1.Twp = String.Empty
                    legal1.Rge = String.Empty
                    legal1.Sec = String.Empty
                    legal1.Custom1 = String.Empty
                    legal1.Custom2 = String.Empty
                    legal1.Custom3 = String.Empty
                    lstLegals.Add(legal1)

                End If

                If String.IsNullOrEmpty(strLegals2) = False Then

                    strLegals2 = strLegals2 & strNames2

                    legal2 = New Legal
                    legal2.DocID = intDocumentID
                    legal2.Notes = strLegals2
                    legal2.LegalSort = 3
                    legal2.Legal = String.Empty
                    legal2.Block = String.Empty
                    legal2.Lot = String.Empty
                    legal2.CityID = 0
                    legal2.SubdivisionID = 0
                    legal2.LegalCompare = 0
                    legal2.Page = 0
                    legal2.SurveyName = String.Empty
                    legal2.AbstractNumber = 0
                    legal2.Twp = String.Empty
                    legal2.Rge = String.Empty
                    legal2.Sec = String.Empty
                    legal2.Custom1 = String.Empty
                    legal2.Custom2 = String.Empty
                    legal2.Custom3 = String.Empty
                    lstLegals.Add(legal2)

                End If

                If String.IsNullOrEmpty(strLegals3) = False Then

                    ' strLegals3 is overwritten with the joined text. It is reset at the start of
                    ' the next row, so the continuation is never joined twice.
                    strLegals3 = strLegals3 & strNames3

                    legal3 = New Legal
                    legal3.DocID = intDocumentID
                    legal3.Notes = strLegals3
                    legal3.LegalSort = 4
                    legal3.Legal = String.Empty
                    legal3.Block = String.Empty
                    legal3.Lot = String.Empty
                    legal3.CityID = 0
                    legal3.SubdivisionID = 0
                    legal3.LegalCompare = 0
                    legal3.Page = 0
                    legal3.SurveyName = String.Empty
                    legal3.AbstractNumber = 0
                    legal3.Twp = String.Empty
                    legal3.Rge = String.Empty
                    legal3.Sec = String.Empty
                    legal3.Custom1 = String.Empty
                    legal3.Custom2 = String.Empty
                    legal3.Custom3 = String.Empty
                    lstLegals.Add(legal3)

                End If

                If String.IsNullOrEmpty(strLegals4) = False Then

                    strLegals4 = strLegals4 & strNames4

                    legal4 = New Legal
                    legal4.DocID = intDocumentID
                    legal4.Notes = strLegals4
                    legal4.LegalSort = 5
                    legal4.Legal = String.Empty
                    legal4.Block = String.Empty
                    legal4.Lot = String.Empty
                    legal4.CityID = 0
                    legal4.SubdivisionID = 0
                    legal4.LegalCompare = 0
                    legal4.Page = 0
                    legal4.SurveyName = String.Empty
                    legal4.AbstractNumber = 0
                    legal4.Twp = String.Empty
                    legal4.Rge = String.Empty
                    legal4.Sec = String.Empty
                    legal4.Custom1 = String.Empty
                    legal4.Custom2 = String.Empty
                    legal4.Custom3 = String.Empty
                    lstLegals.Add(legal4)

                End If

                If String.IsNullOrEmpty(strLegals5) = False Then

                    ' For example, type 5 values at positions 1 to 6 put the sixth in slot 5. A
                    ' type 0 at position 7 then lands in strNames5 and completes this legal.
                    strLegals5 = strLegals5 & strNames5

                    legal5 = New Legal
                    legal5.DocID = intDocumentID
                    legal5.Notes = strLegals5
                    legal5.LegalSort = 6
                    legal5.Legal = String.Empty
                    legal5.Block = String.Empty
                    legal5.Lot = String.Empty
                    legal5.CityID = 0
                    legal5.SubdivisionID = 0
                    legal5.LegalCompare = 0
                    legal5.Page = 0
                    legal5.SurveyName = String.Empty
                    legal5.AbstractNumber = 0
                    legal5.Twp = String.Empty
                    legal5.Rge = String.Empty
                    legal5.Sec = String.Empty
                    legal5.Custom1 = String.Empty
                    legal5.Custom2 = String.Empty
                    legal5.Custom3 = String.Empty
                    lstLegals.Add(legal5)

                End If

                If String.IsNullOrEmpty(strLegals6) = False Then

                    strLegals6 = strLegals6 & strNames6

                    legal6 = New Legal
                    legal6.DocID = intDocumentID
                    legal6.Notes = strLegals6
                    legal6.LegalSort = 7
                    legal6.Legal = String.Empty
                    legal6.Block = String.Empty
                    legal6.Lot = String.Empty
                    legal6.CityID = 0
                    legal6.SubdivisionID = 0
                    legal6.LegalCompare = 0
                    legal6.Page = 0
                    legal6.SurveyName = String.Empty
                    legal6.AbstractNumber = 0
                    legal6.Twp = String.Empty
                    legal6.Rge = String.Empty
                    legal6.Sec = String.Empty
                    legal6.Custom1 = String.Empty
                    legal6.Custom2 = String.Empty
                    legal6.Custom3 = String.Empty
                    lstLegals.Add(legal6)

                End If

                If String.IsNullOrEmpty(strLegals7) = False Then

                    ' strNames7 is non-empty only when a type 6 or 0 value came after the eighth
                    ' opening value and before any ninth one.
                    strLegals7 = strLegals7 & strNames7

                    legal7 = New Legal
                    legal7.DocID = intDocumentID
                    legal7.Notes = strLegals7
                    legal7.LegalSort = 8
                    legal7.Legal = String.Empty
                    legal7.Block = String.Empty
                    legal7.Lot = String.Empty
                    legal7.CityID = 0
                    legal7.SubdivisionID = 0
                    legal7.LegalCompare = 0
                    legal7.Page = 0
                    legal7.SurveyName = String.Empty
                    legal7.AbstractNumber = 0
                    legal7.Twp = String.Empty
                    legal7.Rge = String.Empty
                    legal7.Sec = String.Empty
                    legal7.Custom1 = String.Empty
                    legal7.Custom2 = String.Empty
                    legal7.Custom3 = String.Empty
                    lstLegals.Add(legal7)

                End If

                If String.IsNullOrEmpty(strLegals8) = False Then

                    strLegals8 = strLegals8 & strNames8

                    legal8 = New Legal
                    legal8.DocID = intDocumentID
                    legal8.Notes = strLegals8
                    legal8.LegalSort = 9
                    legal8.Legal = String.Empty
                    legal8.Block = String.Empty
                    legal8.Lot = String.Empty
                    legal8.CityID = 0
                    legal8.SubdivisionID = 0
                    legal8.LegalCompare = 0
                    legal8.Page = 0
                    legal8.SurveyName = String.Empty
                    legal8.AbstractNumber = 0
                    legal8.Twp = String.Empty
                    legal8.Rge = String.Empty
                    legal8.Sec = String.Empty
                    legal8.Custom1 = String.Empty
                    legal8.Custom2 = String.Empty
                    legal8.Custom3 = String.Empty
                    lstLegals.Add(legal8)

                End If

                If String.IsNullOrEmpty(strLegals9) = False Then

                    ' Slot numbers count opened legals, not name positions. Slot 9 holds the tenth
                    ' type 5 or 9 value, which can only come from position 10 or later.
                    strLegals9 = strLegals9 & strNames9

                    legal9 = New Legal
                    legal9.DocID = intDocumentID
                    legal9.Notes = strLegals9
                    legal9.LegalSort = 10
                    legal9.Legal = String.Empty
                    legal9.Block = String.Empty
                    legal9.Lot = String.Empty
                    legal9.CityID = 0
                    legal9.SubdivisionID = 0
                    legal9.LegalCompare = 0
                    legal9.Page = 0
                    legal9.SurveyName = String.Empty
                    legal9.AbstractNumber = 0
                    legal9.Twp = String.Empty
                    legal9.Rge = String.Empty
                    legal9.Sec = String.Empty
                    legal9.Custom1 = String.Empty
                    legal9.Custom2 = String.Empty
                    legal9.Custom3 = String.Empty
                    lstLegals.Add(legal9)

                End If

                If String.IsNullOrEmpty(strLegals10) = False Then

                    ' Slot 10 needs eleven opened legals, so it is filled only from position 11
                    ' onward, and its continuation can only come from the positions after that.
                    strLegals10 = strLegals10 & strNames10

                    legal10 = New Legal
                    legal10.DocID = intDocumentID
                    legal10.Notes = strLegals10
                    legal10.LegalSort = 11
                    legal10.Legal = String.Empty
                    legal10.Block = String.Empty
                    legal10.Lot = String.Empty
                    legal10.CityID = 0
                    legal10.SubdivisionID = 0
                    legal10.LegalCompare = 0
                    legal10.Page = 0
                    legal10.SurveyName = String.Empty
                    legal10.AbstractNumber = 0
                    legal10.Twp = String.Empty
                    legal10.Rge = String.Empty
                    legal10.Sec = String.Empty
                    legal10.Custom1 = String.Empty
                    legal10.Custom2 = String.Empty
                    legal10.Custom3 = String.Empty
                    lstLegals.Add(legal10)

                End If

                If String.IsNullOrEmpty(strLegals11) = False Then

                    strLegals11 = strLegals11 & strNames11

                    legal11 = New Legal
                    legal11.DocID = intDocumentID
                    legal11.Notes = strLegals11
                    legal11.LegalSort = 12
                    legal11.Legal = String.Empty
                    legal11.Block = String.Empty
                    legal11.Lot = String.Empty
                    legal11.CityID = 0
                    legal11.SubdivisionID = 0
                    legal11.LegalCompare = 0
                    legal11.Page = 0
                    legal11.SurveyName = String.Empty
                    legal11.AbstractNumber = 0
                    legal11.Twp = String.Empty
                    legal11.Rge = String.Empty
                    legal11.Sec = String.Empty
                    legal11.Custom1 = String.Empty
                    legal11.Custom2 = String.Empty
                    legal11.Custom3 = String.Empty
                    lstLegals.Add(legal11)

                End If

                If String.IsNullOrEmpty(strLegals12) = False Then

                    strLegals12 = strLegals12 & strNames12

                    legal12 = New Legal
                    legal12.DocID = intDocumentID
                    legal12.Notes = strLegals12
                    legal12.LegalSort = 13
                    legal12.Legal = String.Empty
                    legal12.Block = String.Empty
                    legal12.Lot = String.Empty
                    legal12.CityID = 0
                    legal12.SubdivisionID = 0
                    legal12.LegalCompare = 0
                    legal12.Page = 0
                    legal12.SurveyName = String.Empty
                    legal12.AbstractNumber = 0
                    legal12.Twp = String.Empty
                    legal12.Rge = String.Empty
                    legal12.Sec = String.Empty
                    legal12.Custom1 = String.Empty
                    legal12.Custom2 = String.Empty
                    legal12.Custom3 = String.Empty
                    lstLegals.Add(legal12)

                End If

                If String.IsNullOrEmpty(strLegals13) = False Then

                    ' Slot 13 needs fourteen opening values, which leaves at most position 15 to
                    ' supply its continuation, so strNames13 holds at most one piece.
                    strLegals13 = strLegals13 & strNames13

                    legal13 = New Legal
                    legal13.DocID = intDocumentID
                    legal13.Notes = strLegals13
                    legal13.LegalSort = 14
                    legal13.Legal = String.Empty
                    legal13.Block = String.Empty
                    legal13.Lot = String.Empty
                    legal13.CityID = 0
                    legal13.SubdivisionID = 0
                    legal13.LegalCompare = 0
                    legal13.Page = 0
                    legal13.SurveyName = String.Empty
                    legal13.AbstractNumber = 0
                    legal13.Twp = String.Empty
                    legal13.Rge = String.Empty
                    legal13.Sec = String.Empty
                    legal13.Custom1 = String.Empty
                    legal13.Custom2 = String.Empty
                    legal13.Custom3 = String.Empty
                    lstLegals.Add(legal13)

                End If

                If String.IsNullOrEmpty(strLegals14) = False Then

                    ' Slot 14 is filled only when every position opened a legal, so no position is
                    ' left for type 6 or 0 text, and strNames14 is empty here.
                    strLegals14 = strLegals14 & strNames14

                    legal14 = New Legal
                    legal14.DocID = intDocumentID
                    legal14.Notes = strLegals14
                    legal14.LegalSort = 15
                    legal14.Legal = String.Empty
                    legal14.Block = String.Empty
                    legal14.Lot = String.Empty
                    legal14.CityID = 0
                    legal14.SubdivisionID = 0
                    legal14.LegalCompare = 0
                    legal14.Page = 0
                    legal14.SurveyName = String.Empty
                    legal14.AbstractNumber = 0
                    legal14.Twp = String.Empty
                    legal14.Rge = String.Empty
                    legal14.Sec = String.Empty
                    legal14.Custom1 = String.Empty
                    legal14.Custom2 = String.Empty
                    legal14.Custom3 = String.Empty
                    ' After this last test the list holds zero to fifteen legals. It goes to
                    ' StoreLegals even when empty, for example for a row whose positions were all
                    ' type 6 or 0.
                    lstLegals.Add(legal14)

                End If


                'Store in designated table
                legals.StoreLegals(lstLegals)

            Else
                ' The log line carries the three trimmed parts of the file number, so the source
                ' row can be found again.
                WriteLogEntry("Unable to locate document for legal description having YearFile " & strYearFiled & _
                                " MmddFiled " & strMmddFiled & " and FeeNum " & strFeeNum)

            End If

        Loop

        ' Only the reader and the commands are released here. Neither connection passed in is
        ' closed by this method.
        rdrSrc.Close()
        ' The reader is closed first, because the command was running it.
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Class
