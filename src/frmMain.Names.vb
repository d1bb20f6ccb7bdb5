Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Converts the grantor and grantee names of every source instrument into Party records for the
    ''' new store, one StoreParties call per joined source row. conSrc must already be open: the
    ''' adapter's Fill opens a closed connection by itself, but ExecuteReader does not. Both
    ''' connections belong to the caller and are left open.
    ''' </summary>
    Public Sub ConvertNames(ByVal conSrc As OleDbConnection, _
                                  ByVal conDest As SqlConnection)

        ' cmdSrc is the only command that carries the join query. The adapter uses it for the
        ' counting pass, and the reader pass executes it a second time, so both passes run the
        ' same SQL text on the same connection. A change to the query therefore goes only into the
        ' string assigned to CommandText below.
        Dim cmdSrc As New OleDbCommand
        ' cmdDest is bound to conDest further down and disposed at the end together with cmdSrc.
        ' The ID lookups inside the loop are given conDest itself as an argument rather than this
        ' command.
        Dim cmdDest As New SqlCommand
        ' The adapter is used once, before the loop, to fill dtSrc. All per-row work reads from
        ' drSrc, not from the filled table.
        Dim daSrc As New OleDbDataAdapter
        Dim drSrc As OleDbDataReader
        ' Fill copies every joined row into this table. Only its row count is taken right after
        ' Fill, so for the rest of the method the table's rows sit in memory beside the reader
        ' that streams the same rows.
        Dim dtSrc As New DataTable
        Dim parties As New List(Of ConversionStorage.Domain.Party)
        Dim newParties As New List(Of ConversionStorage.Domain.Party)
        Dim strSQL As String
        Dim strNum As String
        Dim intRows As Integer
        Dim dtmDateFiled As Date
        ' GetDocID sets this once per row, and every Party built for that row copies it into
        ' DocumentID. All of a row's grantors and grantees therefore point at the same document.
        Dim lngDocID As Integer
        Dim lngDeptID As Integer
        Dim lngFileID As Integer
        Dim lngCount As Integer
        Dim lngNewNameID As Integer
        Dim legals As List(Of ConversionStorage.Domain.Legal)
        ' A fresh list is assigned on every row before it is handed to StoreParties, so the list
        ' passed for one document holds only that document's parties.
        Dim docParties As List(Of ConversionStorage.Domain.Party)
        ' The slot strings form six groups of fifteen, where pG_k is slot k of group G. Groups 1
        ' and 2 supply the party names. Groups 3 and 4 hold text that is appended to the grantor
        ' or grantee in the same slot k. Slot k of groups 1 and 2 becomes SortOrder k + 1, so
        ' p2_4, for example, becomes the grantee with SortOrder 5.
        Dim p1_0, p1_1, p1_2, p1_3, p1_4, p1_5, p1_6, p1_7, p1_8, p1_9, p1_10, p1_11, p1_12, p1_13, p1_14 As String
        Dim p2_0, p2_1, p2_2, p2_3, p2_4, p2_5, p2_6, p2_7, p2_8, p2_9, p2_10, p2_11, p2_12, p2_13, p2_14 As String
        Dim p3_0, p3_1, p3_2, p3_3, p3_4, p3_5, p3_6, p3_7, p3_8, p3_9, p3_10, p3_11, p3_12, p3_13, p3_14 As String
        Dim p4_0, p4_1, p4_2, p4_3, p4_4, p4_5, p4_6, p4_7, p4_8, p4_9, p4_10, p4_11, p4_12, p4_13, p4_14 As String
        Dim p5_0, p5_1, p5_2, p5_3, p5_4, p5_5, p5_6, p5_7, p5_8, p5_9, p5_10, p5_11, p5_12, p5_13, p5_14 As String
        Dim p6_0, p6_1, p6_2, p6_3, p6_4, p6_5, p6_6, p6_7, p6_8, p6_9, p6_10, p6_11, p6_12, p6_13, p6_14 As String
        ' strFeeNum is reset to empty before its NULL check on each row, so one row's fee number
        ' cannot leak into the next row's document number.
        Dim strFeeNum As String
        ' strYear and strMm are reset before their NULL checks for the same reason. A NULL year on
        ' one row pads to "0000" and does not reuse the year of the row before it.
        Dim strYear As String
        Dim strMm As String
        ' There is one Party variable for each grantor slot and each grantee slot. A variable gets
        ' a new instance only when its slot is non-empty, and docParties keeps that instance. On
        ' the next row the variable is simply assigned again.
        Dim party1_0, party1_1, party1_2, party1_3, party1_4, party1_5, party1_6, party1_7, party1_8, party1_9, party1_10, party1_11, party1_12, party1_13, party1_14 As ConversionStorage.Domain.Party
        Dim party2_0, party2_1, party2_2, party2_3, party2_4, party2_5, party2_6, party2_7, party2_8, party2_9, party2_10, party2_11, party2_12, party2_13, party2_14 As ConversionStorage.Domain.Party
        ' All four strings are rebuilt on each pass of the column loop: the fixed prefix, the
        ' position as text, the name column and the type column. Position 10 overrides only the
        ' name column.
        Dim strNameCol, strNameNum, strNameColName, strNameColAttrib As String
        ' i runs over positions 1 to 15. Because it is an Integer, i.ToString has no leading
        ' zeros, so the loop builds "Name1" and not "Name01".
        Dim i As Integer

        ' Both commands are bound before the department check, so the early exit still leaves them
        ' tied to the caller's connections.
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        ' mWarning is cleared first so that it describes only this run. It is set when the method
        ' gives up for lack of a department.
        mWarning = False

        ' Without a department there is nothing to look up in the destination, so the user is told
        ' and nothing is read from the source.
        If cboDepartments.Text = "" Then
            ' The test compares only with the empty string. A department text made of a single
            ' space passes it and goes to GetDepartmentID unchanged. The message box is modal, so
            ' the method waits here until the user closes it.
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            ' Me.mWarning is the same field that was cleared above. This method sets it to True
            ' nowhere else, so True after the call means the run stopped at the department check.
            Me.mWarning = True
            ' The return comes before GetDepartmentID and before any query, so neither database is
            ' read or written when no department is chosen.
            Exit Sub
        End If

        ' strNum holds the department text only until the ID lookup. Inside the loop it is reused
        ' as the document number.
        strNum = cboDepartments.Text
        ' The department ID is looked up once per call, on the destination connection, before the
        ' source query runs. The per-row lookups below do not repeat it.
        lngDeptID = GetDepartmentID(conDest, strNum)

        ' The inner join keeps only names whose DateFiled and FeeNum match an instrument, and that
        ' instrument supplies YearFiled, MmddFiled and Code. A NULL FeeNum fails the <> '' test
        ' just as an empty one does, so both are skipped. Rows come out in filing order, which is
        ' the order the status line and log show them.
        strSQL = "SELECT none_INST_NAMES.*, YearFiled, MmddFiled, Code FROM none_INST_NAMES INNER JOIN none_INSTRUMENTS ON none_INST_NAMES.DateFiled = none_INSTRUMENTS.DateFiled AND none_INST_NAMES.FeeNum = none_INSTRUMENTS.FeeNum WHERE none_INST_NAMES.FeeNum <> '' ORDER BY YearFiled, MmddFiled, none_INST_NAMES.FeeNum"

        ' The SQL is fixed text with no parameters. Nothing from the department choice goes into
        ' it, so every department selection reads the same source rows.
        cmdSrc.CommandText = strSQL
        ' Because the adapter reuses this command rather than a new one, Fill runs on conSrc with
        ' exactly the text the reader will execute later.
        daSrc.SelectCommand = cmdSrc

        ' Fill finishes with its own reader before it returns, so the reader opened next does not
        ' overlap with it on conSrc.
        daSrc.Fill(dtSrc)
        ' intRows is the number of joined rows at the moment of Fill. The reader runs the query
        ' again, so if the source tables change in between, the loop can see a different number of
        ' rows than intRows holds, for example 500 at Fill and 502 in the loop.
        intRows = dtSrc.Rows.Count

        ' The same query runs again here as a forward-only reader. The reader stays open on conSrc
        ' for the whole loop, while every destination lookup and store goes through conDest.
        drSrc = cmdSrc.ExecuteReader()

        ' Each source row is handled by itself. Its names are collected into the slot variables,
        ' joined, and stored before the next row is read.
        Do While drSrc.Read()

            ' DateFiled is read straight into a Date. The range check below only adjusts the year
            ' of a value that converts.
            dtmDateFiled = drSrc("DateFiled")

            ' 1753 is the earliest year SQL Server's datetime type accepts, and a year after the
            ' current one is treated as bad data. Either way the date becomes 1 January 1900, so
            ' several bad dates with the same document number lead to the same lookup.
            If Year(dtmDateFiled) < 1753 Or Year(dtmDateFiled) > Year(Now()) Or Not IsDate(dtmDateFiled) Then
                ' Day and month are both 1, so reading the literal month-first or day-first gives
                ' the same date.
                dtmDateFiled = DateValue("1/1/1900")
            End If

            ' lngCount, lngFileID and lngNewNameID go back to zero at the start of each row, so no
            ' value from the previous document carries over.
            lngCount = 0
            lngFileID = 0
            lngNewNameID = 0

            ' All 90 slots are emptied on every row, because an empty slot is what marks it as
            ' free. A name left over from the previous row would otherwise be attached to this
            ' document.
            p1_0 = String.Empty : p1_1 = String.Empty : p1_2 = String.Empty : p1_3 = String.Empty : p1_4 = String.Empty : p1_5 = String.Empty : p1_6 = String.Empty : p1_7 = String.Empty : p1_8 = String.Empty : p1_9 = String.Empty : p1_10 = String.Empty : p1_11 = String.Empty : p1_12 = String.Empty : p1_13 = String.Empty : p1_14 = String.Empty
            ' Emptying the grantee group matters because a grantee left from the previous row
            ' would sit in slot 0. It would be stored again under this row's DocumentID, and this
            ' row's first grantee would get SortOrder 2 instead of 1.
            p2_0 = String.Empty : p2_1 = String.Empty : p2_2 = String.Empty : p2_3 = String.Empty : p2_4 = String.Empty : p2_5 = String.Empty : p2_6 = String.Empty : p2_7 = String.Empty : p2_8 = String.Empty : p2_9 = String.Empty : p2_10 = String.Empty : p2_11 = String.Empty : p2_12 = String.Empty : p2_13 = String.Empty : p2_14 = String.Empty
            ' Groups 3 and 4 must also start empty, because slot k of each is appended to grantor
            ' or grantee k with no check. A leftover suffix would be glued onto this row's name in
            ' the same slot.
            p3_0 = String.Empty : p3_1 = String.Empty : p3_2 = String.Empty : p3_3 = String.Empty : p3_4 = String.Empty : p3_5 = String.Empty : p3_6 = String.Empty : p3_7 = String.Empty : p3_8 = String.Empty : p3_9 = String.Empty : p3_10 = String.Empty : p3_11 = String.Empty : p3_12 = String.Empty : p3_13 = String.Empty : p3_14 = String.Empty
            p4_0 = String.Empty : p4_1 = String.Empty : p4_2 = String.Empty : p4_3 = String.Empty : p4_4 = String.Empty : p4_5 = String.Empty : p4_6 = String.Empty : p4_7 = String.Empty : p4_8 = String.Empty : p4_9 = String.Empty : p4_10 = String.Empty : p4_11 = String.Empty : p4_12 = String.Empty : p4_13 = String.Empty : p4_14 = String.Empty
            ' Groups 5 and 6 use the same first-free-slot rule as the other groups, so they are
            ' reset for the same reason.
            p5_0 = String.Empty : p5_1 = String.Empty : p5_2 = String.Empty : p5_3 = String.Empty : p5_4 = String.Empty : p5_5 = String.Empty : p5_6 = String.Empty : p5_7 = String.Empty : p5_8 = String.Empty : p5_9 = String.Empty : p5_10 = String.Empty : p5_11 = String.Empty : p5_12 = String.Empty : p5_13 = String.Empty : p5_14 = String.Empty
            p6_0 = String.Empty : p6_1 = String.Empty : p6_2 = String.Empty : p6_3 = String.Empty : p6_4 = String.Empty : p6_5 = String.Empty : p6_6 = String.Empty : p6_7 = String.Empty : p6_8 = String.Empty : p6_9 = String.Empty : p6_10 = String.Empty : p6_11 = String.Empty : p6_12 = String.Empty : p6_13 = String.Empty : p6_14 = String.Empty

            ' Year and month-day are optional. When one is NULL it pads to "0000" in the document
            ' number below, and Trim is not given a DBNull.
            strYear = String.Empty
            ' Trim turns the field into text before trimming. A numeric YearFiled of 1998 becomes
            ' "1998", and a text value " 1998 " also becomes "1998" before it is padded.
            If Not IsDBNull(drSrc("YearFiled")) Then strYear = Trim(drSrc("YearFiled"))
            strMm = String.Empty
            ' A MmddFiled of 312 trims to "312" and pads to "0312" below. A value already stored
            ' as "0312" is used as it is.
            If Not IsDBNull(drSrc("MmddFiled")) Then strMm = Trim(drSrc("MmddFiled"))

            ' A NULL fee number is padded to nine zeros. The query already drops empty and NULL
            ' FeeNum, so here that only follows from the check.
            strFeeNum = String.Empty
            If Not IsDBNull(drSrc("FeeNum")) Then
                strFeeNum = Trim(drSrc("FeeNum"))
                ' Apostrophes are removed, so a fee number written with one builds the same key as
                ' the same number without it.
                strFeeNum = strFeeNum.Replace("'", "")
            End If

            ' The document number is year(4) + month-day(4) + fee(9), each padded with leading
            ' zeros. For example, "1998", "312" and "4567" give "1998" + "0312" + "000004567" =
            ' "19980312000004567". PadLeft never shortens, so a longer part makes a longer key.
            strNum = strYear.PadLeft(4, "0"c) & strMm.PadLeft(4, "0"c) & strFeeNum.PadLeft(9, "0"c)
            ' Parties are tied to whatever ID this lookup returns for the number and the (possibly
            ' adjusted) filing date.
            lngDocID = GetDocID(conDest, strNum, dtmDateFiled)

            ' There are 15 name columns per row, each with a type column next to it. The type
            ' picks which of the six slot groups receives the name.
            For i = 1 To 15
                ' The same prefix "Name" starts both the name column and the type column, so the
                ' two columns built for a position always carry the same number.
                strNameCol = "Name"
                ' For position 10 this still gives "10". The name column built from it is replaced
                ' a few lines down, while the type column keeps it.
                strNameNum = i.ToString
                ' The reader's indexer fails for a column that is not in the result. Name1 to
                ' Name15 except Name10, along with Names0 and NameType1 to NameType15, must
                ' therefore all exist in none_INST_NAMES for any row to be processed.
                strNameColName = strNameCol & strNameNum
                ' For i = 3 this gives "Name3" and "NameType3".
                strNameColAttrib = strNameCol & "Type" & i.ToString

                ' Position 10 does not follow the NameN pattern. Its name is read from "Names0",
                ' while its type still comes from "NameType10"; a name without a type is skipped.
                If i = 10 Then
                    ' Because strNameColName is overwritten here, Name10 itself is never read.
                    ' strNameColAttrib still holds NameType10, although the checks below name that
                    ' column directly.
                    strNameColName = "Names0"
                    ' AndAlso reads NameType10 only when Names0 holds a value. A row whose Names0
                    ' is NULL therefore takes the same path as a row with no name at position 10.
                    If Not IsDBNull(drSrc(strNameColName)) AndAlso Not IsDBNull(drSrc("NameType10")) Then
                        ' The type is compared as text. A value that matches none of the cases
                        ' drops the name for this row.
                        Select Case drSrc("NameType10")
                            ' The type is not trimmed before the comparison, so a text value such
                            ' as "1 " with a trailing blank matches no case, and the name is
                            ' dropped. Position 10 is handled at its turn in the loop, so its name
                            ' takes the next free slot after any names of the same group found in
                            ' positions 1 to 9.
                            Case "1"
                                ' Within a group, slots are filled in order, and the name goes
                                ' into the first one that is still empty. A name read as an empty
                                ' string keeps its slot "free", so the next name of that group
                                ' takes the slot over. The slots therefore stay contiguous from _0
                                ' upward.
                                If String.IsNullOrEmpty(p1_0) Then
                                    ' Assigning the field to a String turns it into text. The name
                                    ' is not trimmed, so leading or trailing blanks stay in the
                                    ' stored name and count toward the 70-character limit.
                                    p1_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_1) Then
                                    ' This branch is reached only when slot 0 already holds a
                                    ' non-empty name, so the new name becomes the row's second
                                    ' grantor.
                                    p1_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_2) Then
                                    p1_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_3) Then
                                    p1_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_4) Then
                                    p1_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_5) Then
                                    p1_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_6) Then
                                    p1_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_7) Then
                                    p1_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_8) Then
                                    p1_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_9) Then
                                    p1_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_10) Then
                                    p1_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_11) Then
                                    p1_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_12) Then
                                    p1_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_13) Then
                                    p1_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_14) Then
                                    ' Fifteen slots per group match the fifteen columns, so a
                                    ' single row cannot bring more names of one type than there
                                    ' are slots.
                                    p1_14 = drSrc(strNameColName)
                                End If
                            ' Type 2 names fill the grantee group, which becomes PartyType 2.
                            Case "2"
                                ' Grantee names fill p2 from slot 0 in the order their positions
                                ' appear in the row, so the third type 2 name found is stored with
                                ' SortOrder 3.
                                If String.IsNullOrEmpty(p2_0) Then
                                    p2_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_1) Then
                                    p2_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_2) Then
                                    p2_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_3) Then
                                    p2_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_4) Then
                                    p2_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_5) Then
                                    p2_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_6) Then
                                    p2_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_7) Then
                                    p2_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_8) Then
                                    p2_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_9) Then
                                    p2_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_10) Then
                                    p2_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_11) Then
                                    p2_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_12) Then
                                    p2_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_13) Then
                                    p2_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p2_14) Then
                                    p2_14 = drSrc(strNameColName)
                                End If
                            ' Type 3 names are not stored alone. Each one is appended to the
                            ' grantor in the same slot position.
                            Case "3"
                                ' A type 3 slot is paired with a grantor slot by index alone, not
                                ' by the column the grantor came from. With grantors in Name1 and
                                ' Name4 and one type 3 entry in Name5, that entry lands in slot 0
                                ' and is appended to the Name1 grantor.
                                If String.IsNullOrEmpty(p3_0) Then
                                    p3_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_1) Then
                                    p3_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_2) Then
                                    p3_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_3) Then
                                    p3_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_4) Then
                                    p3_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_5) Then
                                    p3_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_6) Then
                                    p3_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_7) Then
                                    p3_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_8) Then
                                    p3_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_9) Then
                                    p3_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_10) Then
                                    p3_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_11) Then
                                    p3_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_12) Then
                                    p3_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_13) Then
                                    p3_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_14) Then
                                    p3_14 = drSrc(strNameColName)
                                End If
                            ' Type 4 names are appended to the grantee in the same slot position.
                            Case "4"
                                ' Type 4 pairing follows the same rule. The row's first type 4
                                ' entry joins the first grantee and the second joins the second,
                                ' whatever columns they came from.
                                If String.IsNullOrEmpty(p4_0) Then
                                    p4_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_1) Then
                                    p4_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_2) Then
                                    p4_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_3) Then
                                    p4_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_4) Then
                                    p4_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_5) Then
                                    p4_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_6) Then
                                    p4_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_7) Then
                                    p4_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_8) Then
                                    p4_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_9) Then
                                    p4_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_10) Then
                                    p4_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_11) Then
                                    p4_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_12) Then
                                    p4_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_13) Then
                                    p4_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p4_14) Then
                                    p4_14 = drSrc(strNameColName)
                                End If
                            Case "5"
                                ' Group 5 fills by the same first-free-slot search as the other
                                ' groups, starting from slot 0 for each row.
                                If String.IsNullOrEmpty(p5_0) Then
                                    p5_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_1) Then
                                    p5_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_2) Then
                                    p5_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_3) Then
                                    p5_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_4) Then
                                    p5_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_5) Then
                                    p5_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_6) Then
                                    p5_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_7) Then
                                    p5_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_8) Then
                                    p5_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_9) Then
                                    p5_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_10) Then
                                    p5_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_11) Then
                                    p5_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_12) Then
                                    p5_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_13) Then
                                    p5_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_14) Then
                                    p5_14 = drSrc(strNameColName)
                                End If
                            Case "6"
                                ' Group 6 fills by the same search. Type 0 names also land in this
                                ' group.
                                If String.IsNullOrEmpty(p6_0) Then
                                    p6_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_1) Then
                                    p6_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_2) Then
                                    p6_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_3) Then
                                    p6_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_4) Then
                                    p6_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_5) Then
                                    p6_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_6) Then
                                    p6_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_7) Then
                                    p6_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_8) Then
                                    p6_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_9) Then
                                    p6_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_10) Then
                                    p6_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_11) Then
                                    p6_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_12) Then
                                    p6_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_13) Then
                                    p6_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_14) Then
                                    p6_14 = drSrc(strNameColName)
                                End If
                            ' Type 7 shares the type 1 slots, so type 1 and type 7 names are
                            ' numbered together in the order their columns appear.
                            Case "7"
                                ' Types 1 and 7 share these slots, so column order decides their
                                ' numbering. A type 7 name in Name1 and a type 1 name in Name2
                                ' give the type 7 name SortOrder 1 and the type 1 name SortOrder
                                ' 2.
                                If String.IsNullOrEmpty(p1_0) Then
                                    p1_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_1) Then
                                    p1_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_2) Then
                                    p1_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_3) Then
                                    p1_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_4) Then
                                    p1_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_5) Then
                                    p1_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_6) Then
                                    p1_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_7) Then
                                    p1_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_8) Then
                                    p1_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_9) Then
                                    p1_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_10) Then
                                    p1_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_11) Then
                                    p1_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_12) Then
                                    p1_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_13) Then
                                    p1_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p1_14) Then
                                    p1_14 = drSrc(strNameColName)
                                End If
                            ' Type 8 shares the type 3 slots, so its names are appended to
                            ' grantors as well.
                            Case "8"
                                ' Because the slots are shared, a type 3 name in Name2 and a type
                                ' 8 name in Name3 become suffix slots 0 and 1, appended to the
                                ' first and second grantors.
                                If String.IsNullOrEmpty(p3_0) Then
                                    p3_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_1) Then
                                    p3_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_2) Then
                                    p3_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_3) Then
                                    p3_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_4) Then
                                    p3_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_5) Then
                                    p3_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_6) Then
                                    p3_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_7) Then
                                    p3_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_8) Then
                                    p3_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_9) Then
                                    p3_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_10) Then
                                    p3_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_11) Then
                                    p3_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_12) Then
                                    p3_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_13) Then
                                    p3_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p3_14) Then
                                    p3_14 = drSrc(strNameColName)
                                End If
                            ' Type 9 is sent to the type 5 group.
                            Case "9"
                                If String.IsNullOrEmpty(p5_0) Then
                                    p5_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_11) Then
                                    p5_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_2) Then
                                    p5_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_3) Then
                                    p5_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_4) Then
                                    p5_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_5) Then
                                    p5_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_6) Then
                                    p5_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_7) Then
                                    p5_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_8) Then
                                    p5_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_9) Then
                                    p5_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_10) Then
                                    p5_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_11) Then
                                    p5_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_12) Then
                                    p5_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_13) Then
                                    p5_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p5_14) Then
                                    p5_14 = drSrc(strNameColName)
                                End If
                            ' Type 0 is sent to the type 6 group.
                            Case "0"
                                ' "0" is a separate case value from "6", but both codes lead to
                                ' the same group, so their names are numbered together in column
                                ' order.
                                If String.IsNullOrEmpty(p6_0) Then
                                    p6_0 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_1) Then
                                    p6_1 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_2) Then
                                    p6_2 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_3) Then
                                    p6_3 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_4) Then
                                    p6_4 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_5) Then
                                    p6_5 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_6) Then
                                    p6_6 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_7) Then
                                    p6_7 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_8) Then
                                    p6_8 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_9) Then
                                    p6_9 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_10) Then
                                    p6_10 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_11) Then
                                    p6_11 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_12) Then
                                    p6_12 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_13) Then
                                    p6_13 = drSrc(strNameColName)
                                ElseIf String.IsNullOrEmpty(p6_14) Then
                                    p6_14 = drSrc(strNameColName)
                                End If
                        End Select
                    End If
                Else
                    ' A column that is NULL contributes nothing and takes no slot.
                    If Not IsDBNull(drSrc(strNameColName)) Then
                        ' A name whose type column is NULL is skipped, because without a type it
                        ' cannot be placed in a group.
                        If Not IsDBNull(drSrc(strNameColAttrib)) Then
                            ' This Select repeats the position-10 mapping above, so any change to
                            ' how a type code maps to a group has to be made in both places.
                            Select Case drSrc(strNameColAttrib)
                                ' All positions except 10 arrive here. Position 10 is handled in
                                ' the branch above at its turn in the loop, so a type 1 name in
                                ' Names0 is placed after type 1 names from Name1 to Name9 and
                                ' before those from Name11 to Name15.
                                Case "1"
                                    ' This search matches the one in the position 10 branch. Both
                                    ' branches write the same group variables, so they share one
                                    ' numbering per group.
                                    If String.IsNullOrEmpty(p1_0) Then
                                        p1_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_1) Then
                                        p1_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_2) Then
                                        p1_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_3) Then
                                        p1_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_4) Then
                                        p1_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_5) Then
                                        p1_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_6) Then
                                        p1_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_7) Then
                                        p1_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_8) Then
                                        p1_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_9) Then
                                        p1_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_10) Then
                                        p1_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_11) Then
                                        p1_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_12) Then
                                        p1_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_13) Then
                                        p1_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_14) Then
                                        p1_14 = drSrc(strNameColName)
                                    End If
                                ' Type 2 fills the grantee group here too. With type 2 names in
                                ' Name3 and Name7, the grantees are stored with SortOrder 1 and 2
                                ' in that order.
                                Case "2"
                                    If String.IsNullOrEmpty(p2_0) Then
                                        p2_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_1) Then
                                        p2_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_2) Then
                                        p2_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_3) Then
                                        p2_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_4) Then
                                        p2_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_5) Then
                                        p2_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_6) Then
                                        p2_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_7) Then
                                        p2_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_8) Then
                                        p2_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_9) Then
                                        p2_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_10) Then
                                        p2_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_11) Then
                                        p2_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_12) Then
                                        p2_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_13) Then
                                        p2_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p2_14) Then
                                        p2_14 = drSrc(strNameColName)
                                    End If
                                ' Type 3 entries from these columns go into the same suffix slots
                                ' as type 3 and type 8 entries from position 10, numbered in
                                ' column order.
                                Case "3"
                                    If String.IsNullOrEmpty(p3_0) Then
                                        p3_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_1) Then
                                        p3_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_2) Then
                                        p3_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_3) Then
                                        p3_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_4) Then
                                        p3_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_5) Then
                                        p3_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_6) Then
                                        p3_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_7) Then
                                        p3_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_8) Then
                                        p3_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_9) Then
                                        p3_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_10) Then
                                        p3_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_11) Then
                                        p3_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_12) Then
                                        p3_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_13) Then
                                        p3_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_14) Then
                                        p3_14 = drSrc(strNameColName)
                                    End If
                                ' Type 4 entries from these columns fill the grantee suffix slots
                                ' in column order, shared with any type 4 entry from position 10.
                                Case "4"
                                    If String.IsNullOrEmpty(p4_0) Then
                                        p4_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_1) Then
                                        p4_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_2) Then
                                        p4_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_3) Then
                                        p4_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_4) Then
                                        p4_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_5) Then
                                        p4_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_6) Then
                                        p4_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_7) Then
                                        p4_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_8) Then
                                        p4_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_9) Then
                                        p4_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_10) Then
                                        p4_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_11) Then
                                        p4_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_12) Then
                                        p4_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_13) Then
                                        p4_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p4_14) Then
                                        p4_14 = drSrc(strNameColName)
                                    End If
                                ' Type 5 fills group 5 here exactly as in the position 10 branch.
                                Case "5"
                                    If String.IsNullOrEmpty(p5_0) Then
                                        p5_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_1) Then
                                        p5_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_2) Then
                                        p5_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_3) Then
                                        p5_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_4) Then
                                        p5_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_5) Then
                                        p5_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_6) Then
                                        p5_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_7) Then
                                        p5_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_8) Then
                                        p5_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_9) Then
                                        p5_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_10) Then
                                        p5_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_11) Then
                                        p5_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_12) Then
                                        p5_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_13) Then
                                        p5_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_14) Then
                                        p5_14 = drSrc(strNameColName)
                                    End If
                                ' Type 6 fills group 6, the same group that type 0 uses.
                                Case "6"
                                    If String.IsNullOrEmpty(p6_0) Then
                                        p6_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_1) Then
                                        p6_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_2) Then
                                        p6_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_3) Then
                                        p6_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_4) Then
                                        p6_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_5) Then
                                        p6_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_6) Then
                                        p6_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_7) Then
                                        p6_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_8) Then
                                        p6_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_9) Then
                                        p6_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_10) Then
                                        p6_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_11) Then
                                        p6_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_12) Then
                                        p6_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_13) Then
                                        p6_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_14) Then
                                        p6_14 = drSrc(strNameColName)
                                    End If
                                ' As above, type 7 adds to the grantor slots shared with type 1.
                                Case "7"
                                    If String.IsNullOrEmpty(p1_0) Then
                                        ' Slot 0 is filled here when no type 1 or type 7 name came
                                        ' from an earlier column, which makes this type 7 name the
                                        ' row's first grantor.
                                        p1_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_1) Then
                                        p1_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_2) Then
                                        p1_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_3) Then
                                        p1_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_4) Then
                                        p1_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_5) Then
                                        p1_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_6) Then
                                        p1_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_7) Then
                                        p1_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_8) Then
                                        p1_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_9) Then
                                        p1_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_10) Then
                                        p1_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_11) Then
                                        p1_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_12) Then
                                        p1_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_13) Then
                                        p1_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p1_14) Then
                                        p1_14 = drSrc(strNameColName)
                                    End If
                                ' As above, type 8 adds to the suffix slots shared with type 3.
                                Case "8"
                                    If String.IsNullOrEmpty(p3_0) Then
                                        p3_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_1) Then
                                        p3_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_2) Then
                                        p3_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_3) Then
                                        p3_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_4) Then
                                        p3_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_5) Then
                                        p3_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_6) Then
                                        p3_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_7) Then
                                        p3_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_8) Then
                                        p3_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_9) Then
                                        p3_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_10) Then
                                        p3_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_11) Then
                                        p3_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_12) Then
                                        p3_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_13) Then
                                        p3_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p3_14) Then
                                        p3_14 = drSrc(strNameColName)
                                    End If
                                Case "9"
                                    If String.IsNullOrEmpty(p5_0) Then
                                        p5_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_11) Then
                                        p5_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_2) Then
                                        p5_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_3) Then
                                        p5_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_4) Then
                                        p5_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_5) Then
                                        p5_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_6) Then
                                        p5_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_7) Then
                                        p5_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_8) Then
                                        p5_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_9) Then
                                        p5_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_10) Then
                                        p5_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_11) Then
                                        p5_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_12) Then
                                        p5_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_13) Then
                                        p5_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p5_14) Then
                                        p5_14 = drSrc(strNameColName)
                                    End If
                                ' As above, type 0 adds to the type 6 slots.
                                Case "0"
                                    If String.IsNullOrEmpty(p6_0) Then
                                        p6_0 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_1) Then
                                        p6_1 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_2) Then
                                        p6_2 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_3) Then
                                        p6_3 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_4) Then
                                        p6_4 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_5) Then
                                        p6_5 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_6) Then
                                        p6_6 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_7) Then
                                        p6_7 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_8) Then
                                        p6_8 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_9) Then
                                        p6_9 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_10) Then
                                        p6_10 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_11) Then
                                        p6_11 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_12) Then
                                        p6_12 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_13) Then
                                        p6_13 = drSrc(strNameColName)
                                    ElseIf String.IsNullOrEmpty(p6_14) Then
                                        p6_14 = drSrc(strNameColName)
                                    End If
                            End Select
                        End If
                    End If
                End If
            Next

            ' The status shows the 17-character document number, not the department.
            UpdateStatus("Converting parties for doc " & strNum, False)
            ' A new list per row keeps one document's parties out of the next document's store
            ' call.
            docParties = New List(Of ConversionStorage.Domain.Party)
            legals = New List(Of ConversionStorage.Domain.Legal)

            '1 grantors
            If Not String.IsNullOrEmpty(p1_0) Then
                ' The grantor in slot k is joined with the type 3/8 entry in the same slot k, with
                ' no separator. If there are fewer of those entries than grantors, the later
                ' grantors get nothing appended. Entries beyond the last grantor are never stored.
                p1_0 = p1_0 & p3_0
                ' The limit applies to the joined name. For example, a 50-character grantor plus a
                ' 30-character suffix gives 80, which is logged and cut to 70.
                If p1_0.Length > 70 Then
                    ' The full joined name is logged before it is cut, so the lost tail can be
                    ' recovered from the log.
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_0)
                    p1_0 = p1_0.Substring(0, 70)
                End If
                ' PartyType 1 marks a grantor. SortOrder is the slot index plus one, and because
                ' the slots fill without gaps, a document's grantors are numbered 1, 2, 3 and so
                ' on.
                party1_0 = New ConversionStorage.Domain.Party With {.PartyName = p1_0, .PartyType = 1, .SortOrder = 1, .DocumentID = lngDocID}
                ' Grantors are added before any grantee, so the list passed to StoreParties holds
                ' all grantors in SortOrder order first and then all grantees in SortOrder order.
                docParties.Add(party1_0)
            End If

            ' Slots fill without gaps, so this test passes only when p1_0 was filled as well. A
            ' second grantor never appears without a first one.
            If Not String.IsNullOrEmpty(p1_1) Then
                p1_1 = p1_1 & p3_1
                ' The test is strictly greater than 70, so a joined name of exactly 70 characters
                ' is kept whole and not logged.
                If p1_1.Length > 70 Then
                    ' Each log line starts with the 17-character document number and "> ", for
                    ' example "19980312000004567> truncating grantor name ...", so each cut can be
                    ' traced to its document.
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_1)
                    ' The cut removes the end of the joined text. When the grantor part alone is
                    ' 70 characters or fewer, only suffix text is lost. For example, a
                    ' 60-character grantor with a 20-character suffix keeps just the first 10
                    ' suffix characters.
                    p1_1 = p1_1.Substring(0, 70)
                End If
                ' Each later block is the same pattern for the next slot, and only the SortOrder
                ' changes.
                party1_1 = New ConversionStorage.Domain.Party With {.PartyName = p1_1, .PartyType = 1, .SortOrder = 2, .DocumentID = lngDocID}
                docParties.Add(party1_1)
            End If

            ' This block reads p3_2, so the row's third type 3 or type 8 entry ends up on this
            ' name.
            If Not String.IsNullOrEmpty(p1_2) Then
                p1_2 = p1_2 & p3_2
                If p1_2.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_2)
                    p1_2 = p1_2.Substring(0, 70)
                End If
                ' SortOrder 3 is slot index 2 plus one.
                party1_2 = New ConversionStorage.Domain.Party With {.PartyName = p1_2, .PartyType = 1, .SortOrder = 3, .DocumentID = lngDocID}
                docParties.Add(party1_2)
            End If

            If Not String.IsNullOrEmpty(p1_3) Then
                p1_3 = p1_3 & p3_3
                If p1_3.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_3)
                    p1_3 = p1_3.Substring(0, 70)
                End If
                party1_3 = New ConversionStorage.Domain.Party With {.PartyName = p1_3, .PartyType = 1, .SortOrder = 4, .DocumentID = lngDocID}
                docParties.Add(party1_3)
            End If

            ' Each block tests only its own slot, so the fifth grantor is built only when the row
            ' held at least five names of type 1 or type 7.
            If Not String.IsNullOrEmpty(p1_4) Then
                p1_4 = p1_4 & p3_4
                If p1_4.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_4)
                    p1_4 = p1_4.Substring(0, 70)
                End If
                party1_4 = New ConversionStorage.Domain.Party With {.PartyName = p1_4, .PartyType = 1, .SortOrder = 5, .DocumentID = lngDocID}
                docParties.Add(party1_4)
            End If

            If Not String.IsNullOrEmpty(p1_5) Then
                p1_5 = p1_5 & p3_5
                If p1_5.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_5)
                    p1_5 = p1_5.Substring(0, 70)
                End If
                party1_5 = New ConversionStorage.Domain.Party With {.PartyName = p1_5, .PartyType = 1, .SortOrder = 6, .DocumentID = lngDocID}
                docParties.Add(party1_5)
            End If

            If Not String.IsNullOrEmpty(p1_6) Then
                p1_6 = p1_6 & p3_6
                If p1_6.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_6)
                    p1_6 = p1_6.Substring(0, 70)
                End If
                party1_6 = New ConversionStorage.Domain.Party With {.PartyName = p1_6, .PartyType = 1, .SortOrder = 7, .DocumentID = lngDocID}
                docParties.Add(party1_6)
            End If

            If Not String.IsNullOrEmpty(p1_7) Then
                p1_7 = p1_7 & p3_7
                If p1_7.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_7)
                    p1_7 = p1_7.Substring(0, 70)
                End If
                party1_7 = New ConversionStorage.Domain.Party With {.PartyName = p1_7, .PartyType = 1, .SortOrder = 8, .DocumentID = lngDocID}
                docParties.Add(party1_7)
            End If

            If Not String.IsNullOrEmpty(p1_8) Then
                p1_8 = p1_8 & p3_8
                If p1_8.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_8)
                    p1_8 = p1_8.Substring(0, 70)
                End If
                party1_8 = New ConversionStorage.Domain.Party With {.PartyName = p1_8, .PartyType = 1, .SortOrder = 9, .DocumentID = lngDocID}
                docParties.Add(party1_8)
            End If

            If Not String.IsNullOrEmpty(p1_9) Then
                p1_9 = p1_9 & p3_9
                If p1_9.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_9)
                    p1_9 = p1_9.Substring(0, 70)
                End If
                party1_9 = New ConversionStorage.Domain.Party With {.PartyName = p1_9, .PartyType = 1, .SortOrder = 10, .DocumentID = lngDocID}
                docParties.Add(party1_9)
            End If

            ' Slot 10 is reached only when eleven or more of the row's positions carried a
            ' grantor-type name.
            If Not String.IsNullOrEmpty(p1_10) Then
                p1_10 = p1_10 & p3_10
                If p1_10.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_10)
                    p1_10 = p1_10.Substring(0, 70)
                End If
                party1_10 = New ConversionStorage.Domain.Party With {.PartyName = p1_10, .PartyType = 1, .SortOrder = 11, .DocumentID = lngDocID}
                docParties.Add(party1_10)
            End If

            If Not String.IsNullOrEmpty(p1_11) Then
                p1_11 = p1_11 & p3_11
                If p1_11.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_11)
                    p1_11 = p1_11.Substring(0, 70)
                End If
                party1_11 = New ConversionStorage.Domain.Party With {.PartyName = p1_11, .PartyType = 1, .SortOrder = 12, .DocumentID = lngDocID}
                docParties.Add(party1_11)
            End If

            If Not String.IsNullOrEmpty(p1_12) Then
                p1_12 = p1_12 & p3_12
                If p1_12.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_12)
                    p1_12 = p1_12.Substring(0, 70)
                End If
                party1_12 = New ConversionStorage.Domain.Party With {.PartyName = p1_12, .PartyType = 1, .SortOrder = 13, .DocumentID = lngDocID}
                docParties.Add(party1_12)
            End If

            If Not String.IsNullOrEmpty(p1_13) Then
                p1_13 = p1_13 & p3_13
                If p1_13.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_13)
                    p1_13 = p1_13.Substring(0, 70)
                End If
                party1_13 = New ConversionStorage.Domain.Party With {.PartyName = p1_13, .PartyType = 1, .SortOrder = 14, .DocumentID = lngDocID}
                docParties.Add(party1_13)
            End If

            ' Each position can fill at most one slot, so this block runs only when all fifteen
            ' positions of the row held a type 1 or type 7 name.
            If Not String.IsNullOrEmpty(p1_14) Then
                p1_14 = p1_14 & p3_14
                If p1_14.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantor name " & p1_14)
                    p1_14 = p1_14.Substring(0, 70)
                End If
                ' The last grantor slot gets SortOrder 15, the highest value this method produces.
                party1_14 = New ConversionStorage.Domain.Party With {.PartyName = p1_14, .PartyType = 1, .SortOrder = 15, .DocumentID = lngDocID}
                ' This is the last grantor that can be added, so every grantee added below comes
                ' after it in the list.
                docParties.Add(party1_14)
            End If

            '2 grantees
            If Not String.IsNullOrEmpty(p2_0) Then
                ' Grantees are joined with the type 4 entry in the same slot, under the same rules
                ' as grantors and their suffixes.
                p2_0 = p2_0 & p4_0
                ' Grantee names share the 70-character limit with grantors, measured after the
                ' type 4 text is appended.
                If p2_0.Length > 70 Then
                    ' This log text says grantee, so a cut grantee and a cut grantor of the same
                    ' document can be told apart in the log.
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_0)
                    p2_0 = p2_0.Substring(0, 70)
                End If
                ' PartyType 2 marks a grantee. Its SortOrder starts again at 1, so the order is
                ' counted within each party type, not across the whole document.
                party2_0 = New ConversionStorage.Domain.Party With {.PartyName = p2_0, .PartyType = 2, .SortOrder = 1, .DocumentID = lngDocID}
                ' In a row with three grantors and two grantees, the grantees are the fourth and
                ' fifth entries of docParties, with SortOrder 1 and 2.
                docParties.Add(party2_0)
            End If

            ' As with grantors, this block runs only when the first grantee slot was filled too.
            If Not String.IsNullOrEmpty(p2_1) Then
                p2_1 = p2_1 & p4_1
                If p2_1.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_1)
                    p2_1 = p2_1.Substring(0, 70)
                End If
                party2_1 = New ConversionStorage.Domain.Party With {.PartyName = p2_1, .PartyType = 2, .SortOrder = 2, .DocumentID = lngDocID}
                docParties.Add(party2_1)
            End If

            If Not String.IsNullOrEmpty(p2_2) Then
                p2_2 = p2_2 & p4_2
                If p2_2.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_2)
                    p2_2 = p2_2.Substring(0, 70)
                End If
                party2_2 = New ConversionStorage.Domain.Party With {.PartyName = p2_2, .PartyType = 2, .SortOrder = 3, .DocumentID = lngDocID}
                docParties.Add(party2_2)
            End If

            If Not String.IsNullOrEmpty(p2_3) Then
                p2_3 = p2_3 & p4_3
                If p2_3.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_3)
                    p2_3 = p2_3.Substring(0, 70)
                End If
                party2_3 = New ConversionStorage.Domain.Party With {.PartyName = p2_3, .PartyType = 2, .SortOrder = 4, .DocumentID = lngDocID}
                docParties.Add(party2_3)
            End If

            If Not String.IsNullOrEmpty(p2_4) Then
                p2_4 = p2_4 & p4_4
                If p2_4.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_4)
                    p2_4 = p2_4.Substring(0, 70)
                End If
                party2_4 = New ConversionStorage.Domain.Party With {.PartyName = p2_4, .PartyType = 2, .SortOrder = 5, .DocumentID = lngDocID}
                docParties.Add(party2_4)
            End If

            If Not String.IsNullOrEmpty(p2_5) Then
                p2_5 = p2_5 & p4_5
                If p2_5.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_5)
                    p2_5 = p2_5.Substring(0, 70)
                End If
                party2_5 = New ConversionStorage.Domain.Party With {.PartyName = p2_5, .PartyType = 2, .SortOrder = 6, .DocumentID = lngDocID}
                docParties.Add(party2_5)
            End If

            If Not String.IsNullOrEmpty(p2_6) Then
                p2_6 = p2_6 & p4_6
                If p2_6.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_6)
                    p2_6 = p2_6.Substring(0, 70)
                End If
                party2_6 = New ConversionStorage.Domain.Party With {.PartyName = p2_6, .PartyType = 2, .SortOrder = 7, .DocumentID = lngDocID}
                docParties.Add(party2_6)
            End If

            If Not String.IsNullOrEmpty(p2_7) Then
                p2_7 = p2_7 & p4_7
                If p2_7.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_7)
                    p2_7 = p2_7.Substring(0, 70)
                End If
                party2_7 = New ConversionStorage.Domain.Party With {.PartyName = p2_7, .PartyType = 2, .SortOrder = 8, .DocumentID = lngDocID}
                docParties.Add(party2_7)
            End If

            If Not String.IsNullOrEmpty(p2_8) Then
                p2_8 = p2_8 & p4_8
                If p2_8.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_8)
                    p2_8 = p2_8.Substring(0, 70)
                End If
                party2_8 = New ConversionStorage.Domain.Party With {.PartyName = p2_8, .PartyType = 2, .SortOrder = 9, .DocumentID = lngDocID}
                docParties.Add(party2_8)
            End If

            If Not String.IsNullOrEmpty(p2_9) Then
                p2_9 = p2_9 & p4_9
                If p2_9.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_9)
                    p2_9 = p2_9.Substring(0, 70)
                End If
                party2_9 = New ConversionStorage.Domain.Party With {.PartyName = p2_9, .PartyType = 2, .SortOrder = 10, .DocumentID = lngDocID}
                docParties.Add(party2_9)
            End If

            If Not String.IsNullOrEmpty(p2_10) Then
                p2_10 = p2_10 & p4_10
                If p2_10.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_10)
                    p2_10 = p2_10.Substring(0, 70)
                End If
                party2_10 = New ConversionStorage.Domain.Party With {.PartyName = p2_10, .PartyType = 2, .SortOrder = 11, .DocumentID = lngDocID}
                docParties.Add(party2_10)
            End If

            If Not String.IsNullOrEmpty(p2_11) Then
                p2_11 = p2_11 & p4_11
                If p2_11.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_11)
                    p2_11 = p2_11.Substring(0, 70)
                End If
                party2_11 = New ConversionStorage.Domain.Party With {.PartyName = p2_11, .PartyType = 2, .SortOrder = 12, .DocumentID = lngDocID}
                docParties.Add(party2_11)
            End If

            If Not String.IsNullOrEmpty(p2_12) Then
                p2_12 = p2_12 & p4_12
                If p2_12.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_12)
                    p2_12 = p2_12.Substring(0, 70)
                End If
                party2_12 = New ConversionStorage.Domain.Party With {.PartyName = p2_12, .PartyType = 2, .SortOrder = 13, .DocumentID = lngDocID}
                docParties.Add(party2_12)
            End If

            If Not String.IsNullOrEmpty(p2_13) Then
                p2_13 = p2_13 & p4_13
                If p2_13.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_13)
                    p2_13 = p2_13.Substring(0, 70)
                End If
                party2_13 = New ConversionStorage.Domain.Party With {.PartyName = p2_13, .PartyType = 2, .SortOrder = 14, .DocumentID = lngDocID}
                docParties.Add(party2_13)
            End If

            ' The fifteenth grantee slot is reached only when every position of the row held a
            ' type 2 name.
            If Not String.IsNullOrEmpty(p2_14) Then
                p2_14 = p2_14 & p4_14
                If p2_14.Length > 70 Then
                    WriteLogEntry(strNum & "> truncating grantee name " & p2_14)
                    p2_14 = p2_14.Substring(0, 70)
                End If
                ' SortOrder 15 is also the top of the grantee numbering.
                party2_14 = New ConversionStorage.Domain.Party With {.PartyName = p2_14, .PartyType = 2, .SortOrder = 15, .DocumentID = lngDocID}
                docParties.Add(party2_14)
            End If

            ' All parties of the row are stored in one call. When no slot was filled, the list is
            ' passed empty.
            ConversionStorage.DataController.Parties.StoreParties(docParties)

        Loop

        ' Closing the reader ends its hold on conSrc. The commands are disposed, but the
        ' connections are not, because they belong to the caller.
        drSrc.Close()
        ' cmdSrc is disposed only after its reader has been closed, because the reader was opened
        ' from it.
        cmdSrc.Dispose()
        ' cmdDest is disposed as well. conDest itself stays open for the caller, as does conSrc.
        cmdDest.Dispose()

    End Sub
End Class
