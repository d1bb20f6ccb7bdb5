' Converts scanned page images from a source OLE DB database into a SQL Server document store, one
' source instrument row at a time. Each row with a book and page gets a document number built from
' its filing fields. If no document with that number exists, one is created, along with two event
' log entries and a primary link to an "IMAGE ONLY" instrument. TIFF files named by book and page
' are then found under the source image folder and copied or moved into a dated department folder,
' and each page is recorded in Images. One destination command is reused for every destination
' statement, so its parameters are cleared around each parameterised insert.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Day Conversions "

#Region " Images "

    ''' <summary>
    ''' Both connections must already be open, because ExecuteScalar and ExecuteReader are called on
    ''' them directly. The form supplies the image folder, the department name and the copy mode,
    ''' chosen by the radCopy and radCopySkip radio buttons, with moving as the fallback.
    ''' </summary>
    Public Sub ConvertImagesDay(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        '-----------------------------------------------------------------------------------
        '   Converts Images
        '-----------------------------------------------------------------------------------
        Dim cmdDest As New SqlCommand
        Dim cmdSrc As New OleDbCommand
        Dim cmdSrc2 As New OleDbCommand
        Dim dirInfo As IO.DirectoryInfo
        Dim objPages As New OleDbDataAdapter
        Dim objImages As IO.DirectoryInfo
        Dim dtrPages As OleDbDataReader
        Dim tImages As New DataTable
        ' dtmRecorded is the filing date taken from the source row, while dtmFiled is the record
        ' date read back from the destination, and only dtmFiled decides the target folder.
        Dim dtmRecorded, dtmFiled As Date
        Dim lngItems As Integer
        Dim lngDocTypeID As Integer
        Dim lngInstrumentID As Integer
        Dim lngImageID As Integer
        Dim lngImageOrder As Integer
        Dim lngPageCount As Integer
        Dim lngDocID As Integer
        Dim rowTemp As DataRow
        Dim strTitle As String
        Dim strFileBook As String
        Dim strFilePage As String
        Dim strImagePath As String
        Dim strImagePath2 As String
        Dim strDestPath As String
        Dim strRelativePath As String
        Dim strRootPath As String
        Dim strDocumentNumber As String
        Dim strBook As String
        Dim strBook2 As String
        Dim strPage As String
        Dim strPage2 As String
        Dim strPageExceptions As String
        Dim strDocument As String
        Dim strDept As String
        Dim strDeptFoldered As String
        Dim strSQL As String
        Dim strDateFiled As String
        Dim strDateRecorded As String
        Dim strRecordDate As String
        Dim strLogDetails As String
        Dim strBackupBook As String
        Dim strBackupPage As String
        Dim intQty As Integer
        Dim strMinPage As String
        Dim strMaxPage As String
        Dim intMinPage As Integer
        Dim intMaxPage As Integer
        Dim strDocFile As String
        Dim strImageFile As String

        Dim strYearFiled As String
        Dim strMMDDFiled As String
        Dim strFeeNum As String

        Dim fi As IO.FileInfo
        strRecordDate = ""
        strBackupBook = ""
        strBackupPage = ""
        lngPageCount = 0
        cmdDest.Connection = conDest
        cmdSrc.Connection = conSrc
        cmdSrc2.Connection = conSrc
        ' The flag is cleared first and set only when the image path is missing, so the caller can
        ' tell an early abort from a completed run.
        mWarning = False

        If txtSrcImages.Text = "" Then
            MessageBox.Show("Please enter the path to the image folder.")
            txtSrcImages.Focus()
            mWarning = True
            Exit Sub
        End If

        '-----------------------------------------------------------------------------------
        '   Set variables
        '-----------------------------------------------------------------------------------

        strDept = cboDepartments.Text

        ' A trailing backslash is added so that later plain concatenation forms valid paths; for
        ' example "C:\Scans" becomes "C:\Scans\".
        strImagePath = txtSrcImages.Text
        If strImagePath.EndsWith("\") = False Then
            strImagePath = strImagePath & "\"
        End If

        strImagePath2 = strImagePath & "SplitImages\"

        '-----------------------------------------------------------------------------------
        '   Get the new resource path
        '-----------------------------------------------------------------------------------

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' If the resource_path option row is missing, ExecuteScalar returns Nothing, which
        ' concatenates as an empty string, so the root becomes just "\Images\".
        strRootPath = cmdDest.ExecuteScalar & "\Images\"

        '-----------------------------------------------------------------------------------
        '   Images
        '-----------------------------------------------------------------------------------

        strSQL = "SELECT YearFiled, MmddFiled, FeeNum, DateFiled, Book, Page, Qty " & _
                 "FROM none_Instruments " & _
                 "WHERE Book <> '' AND Page <> '' ORDER BY Book, Page"

        ' The same query runs twice: once through the adapter into tImages to get the row count in
        ' lngItems, and again as a forward-only reader that drives the main loop in Book, Page
        ' text order.
        cmdSrc.CommandText = strSQL
        objPages.SelectCommand = cmdSrc
        objPages.Fill(tImages)
        lngItems = tImages.Rows.Count


        dtrPages = cmdSrc.ExecuteReader

        ' Parce the records by document number

        Do While dtrPages.Read

            ' Each filing field is read null-safely and trimmed, so a missing value contributes
            ' only zero padding to the document number.
            strYearFiled = String.Empty
            If IsDBNull(dtrPages("YearFiled")) = False Then
                strYearFiled = Trim(dtrPages("YearFiled"))
            End If

            strMMDDFiled = String.Empty
            If IsDBNull(dtrPages("MmddFiled")) = False Then
                strMMDDFiled = Trim(dtrPages("MmddFiled"))
            End If

            strFeeNum = String.Empty
            If IsDBNull(dtrPages("FeeNum")) = False Then
                strFeeNum = Trim(dtrPages("FeeNum"))
                ' Apostrophes are removed from the fee number because the document number is later
                ' embedded in SQL text.
                strFeeNum = strFeeNum.Replace("'", "")
            End If

            ' The number is the year padded to 4, month-day padded to 4 and fee number padded to
            ' 9; for example "2005", "312" and "4521" give "20050312000004521". PadLeft never
            ' truncates, so an overlong part makes the number longer than 17 characters.
            strDocumentNumber = strYearFiled.PadLeft(4, "0"c) & strMMDDFiled.PadLeft(4, "0"c) & strFeeNum.PadLeft(9, "0"c)

            '-----------------------------------------------------------------------------------
            '   Get the record date
            '-----------------------------------------------------------------------------------

            If IsDBNull(dtrPages("DateFiled")) = False Then

                ' A missing filing date falls back to 1/1/1900.
                dtmRecorded = CDate(dtrPages("DateFiled"))

            Else
                dtmRecorded = DateValue("1/1/1900")
            End If

            ' Years before 1753, the lower limit of the SQL Server datetime type, and years after
            ' the current year are also replaced with 1/1/1900, so the insert below never receives
            ' an out-of-range date.
            If Year(dtmRecorded) < 1753 Or _
                Year(dtmRecorded) > Year(Now) Or _
                IsDate(dtmRecorded) = False Then

                dtmRecorded = DateValue("1/1/1900")
            End If
            '-----------------------------------------------------------------------------------
            '   Add document if new
            '-----------------------------------------------------------------------------------

            lngDocID = GetDocID(conDest, strDocumentNumber, dtmRecorded)

            If lngDocID = 0 Then

                ' New documents are stored with the filing's record date, the one looked up above.
                strRecordDate = dtmRecorded.ToShortDateString

                ' The department is read again from the combo box so the inserted DepartmentID
                ' matches the folder name built later from strDept.
                strDept = cboDepartments.Text


                ' Values are concatenated as literal text, so the dates are sent in the current
                ' culture's short date and long time formats and must be parseable by the server.
                strSQL = "INSERT INTO Documents ([DocNumber], [DepartmentID], [RecordDateTime], " & _
                                                "[CreateDateTime], [CreatorID], [LastModDateTime]) " & _
                         "VALUES ('" & _
                                    SqlSafe(strDocumentNumber) & "', " & _
                                    GetDepartmentID(conDest, strDept) & ", '" & _
                                    strRecordDate & "', '" & _
                                    Now.ToShortDateString & " " & _
                                    Now.ToLongTimeString & "', " & _
                                    1 & ", '" & _
                                    Now.ToShortDateString & " " & _
                                    Now.ToLongTimeString & "')"
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()

                ' The new ID is fetched back by document number alone, since the insert returns no
                ' identity value.
                lngDocID = GetDocID(conDest, strDocumentNumber)

                '-----------------------------------------------------------------------------------
                '   Add processing log entry for document creation
                '-----------------------------------------------------------------------------------

                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], " & _
                                                "[ItemType], [ItemID], [Workstation]) " & _
                        "VALUES ('Document Converted', " & _
                                  1 & ", '" & _
                                  Now.ToLongTimeString & " " & _
                                  Now.ToShortDateString & "', " & _
                                "'Document was created via image conversion.', " & _
                                 2 & ", " & _
                                  lngDocID & ", '" & _
                                  GetMachineName() & "')"

                cmdDest.CommandText = strSQL

                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry(strDocumentNumber & "> " & ex.Message)
                End Try

                ' The second entry is backdated to the document's record date and tied to workflow
                ' task 1. A failure is logged the same way and does not stop the run.
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], " & _
                                               "[ItemType], [ItemID], [WorkflowTaskID]) " & _
                        "VALUES ('Created', " & _
                                  1 & ", '" & _
                                  strRecordDate & "', " & _
                                "'Document created.', " & _
                                  2 & ", " & _
                                  lngDocID & ", " & _
                                  1 & ")"

                cmdDest.CommandText = strSQL

                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry(strDocumentNumber & "> " & ex.Message)
                End Try

                '-----------------------------------------------------------------------------------
                '   Add instrument IMAGE ONLY
                '-----------------------------------------------------------------------------------

                lngInstrumentID = GetInstIDByCode(conDest, "IMAGE ONLY")

                If lngInstrumentID = 0 Then
                    strSQL = "INSERT INTO Instruments ([Name], [Code], [IsDocumentType], [Active], [CanRelease]) " & _
                             "VALUES ('IMAGE ONLY', 'IMAGE', " & _
                                1 & ", " & _
                                1 & ", " & _
                                0 & ")"

                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                    lngInstrumentID = GetInstIDByCode(conDest, "IMAGE ONLY")
                End If

                ' The link stores the source Book and Page text as read, before the commas are
                ' stripped from the page further down.
                strSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
                          "VALUES (" & _
                          lngDocID & ", " & _
                          lngInstrumentID & ", '" & _
                          SqlSafe(Trim(dtrPages("Book"))) & "', '" & _
                          SqlSafe(Trim(dtrPages("Page"))) & "', " & _
                          1 & ")"

                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()

            End If


            ' The folder date is the stored record date, so a document that already existed keeps
            ' its original folder even if the source date differs.
            dtmFiled = GetRecordDate(conDest, lngDocID)

            ' In the .NET custom format, a doubled backslash yields a literal backslash; for
            ' department "Recording" and 12 Mar 2005 this gives "Recording\2005\Mar\12", with a
            ' culture-dependent month abbreviation.
            strDeptFoldered = strDept & "\" & Format(dtmFiled, "yyyy\\MMM\\dd")

            strDestPath = strRootPath & strDeptFoldered
            strPageExceptions = strRootPath & "Exceptions\"

            ' CreateDirectory builds every missing level of the chain, so the department, year and
            ' month folders need no separate creation.
            If Directory.Exists(strDestPath) = False Then
                Directory.CreateDirectory(strDestPath)
            End If

            UpdateStatus("Converting images for doc " & strDocumentNumber, False)


            '-----------------------------------------------------------------------------------
            '   Check if the image file is within a range of a book and pages
            '-----------------------------------------------------------------------------------
            intQty = CInt(Val(dtrPages("Qty") & ""))

            strBook = Trim(dtrPages("Book"))
            strPage = Trim(dtrPages("Page"))
            ' Thousands separators are dropped so that, for example, "1,234" can be parsed as
            ' 1234.
            strPage = strPage.Replace(",", "")

            strMinPage = String.Empty
            strMaxPage = String.Empty

            intMinPage = 0
            intMaxPage = 0

            ' For a multi-page instrument, the text before the first hyphen and after the last one
            ' form the range; "12-15" gives 12 to 15 and "12-13-15" also gives 12 to 15. Without a
            ' hyphen, both bounds stay empty and zero.
            If intQty > 1 Then

                If strPage.Contains("-") Then

                    strMinPage = strPage.Substring(0, strPage.IndexOf("-"))
                    strMaxPage = strPage.Substring(strPage.LastIndexOf("-") + 1, strPage.Length - (strPage.LastIndexOf("-") + 1))

                End If

                If IsNumeric(strMinPage) Then intMinPage = CInt(Val(strMinPage))
                If IsNumeric(strMaxPage) Then intMaxPage = CInt(Val(strMaxPage))

            Else

                ' A single-page instrument uses the same number for both bounds. Non-numeric text
                ' such as "12A" leaves both bounds at zero and is handled as one literal page
                ' below.
                strMinPage = strPage
                If IsNumeric(strMinPage) Then

                    intMinPage = CInt(Val(strMinPage))

                    intMaxPage = intMinPage

                End If

            End If

            objImages = New DirectoryInfo(strImagePath)

            lngPageCount = 0

            ' This branch handles a page that is not a number, including a multi-page row with no
            ' hyphen, whose empty bound pads to "0000". Book "B12" with page "12A" looks for "B12
            ' 012A.tif" and stores it as page 1.
            If IsNumeric(strMinPage) = False Then

                lngPageCount = lngPageCount + 1

                strFileBook = strBook & " " & strMinPage.PadLeft(4, "0"c)

                strImageFile = strFileBook & ".tif"

                strDocFile = strDocumentNumber & "-" & lngPageCount.ToString.PadLeft(4, "0"c) & ".tif"

                ' The whole source tree, including subfolders, is enumerated again for every page,
                ' and the first file whose name equals the expected one is used.
                For Each fi In objImages.GetFiles("*.tif", SearchOption.AllDirectories)

                    If fi.Name = strImageFile Then

                        '-----------------------------------------------------------------------------------
                        '   Copy the page to the document folder
                        '-----------------------------------------------------------------------------------

                        If radCopy.Checked Then

                            If File.Exists(strDestPath & "\" & strDocFile) Then
                                Try
                                    File.Copy(fi.FullName, strDestPath & "\" & strDocFile, True)
                                Catch ex As Exception
                                    WriteLogEntry("Overwriting file " & strDocFile & " failed: " & ex.Message)
                                End Try
                            Else
                                File.Copy(fi.FullName, strDestPath & "\" & strDocFile, True)
                            End If

                        Else
                            ' In skip mode, copying without overwrite throws when the target
                            ' exists, and any failure is logged as the file already existing.
                            If radCopySkip.Checked Then
                                Try
                                    File.Copy(fi.FullName, strDestPath & "\" & strDocFile)
                                Catch ex As Exception
                                    WriteLogEntry(strDocFile & " image file already exists")
                                End Try
                            Else
                                ' Otherwise the source file is moved, so a second run cannot find
                                ' it again; a move onto an existing target fails and is logged.
                                Try
                                    File.Move(fi.FullName, strDestPath & "\" & strDocFile)
                                Catch ex As Exception
                                    WriteLogEntry(strDocFile & " image file could not be moved: " & ex.Message)
                                End Try
                            End If
                        End If

                        Exit For
                    End If

                Next

                ' The Images row is checked and written whether or not a matching file was found
                ' above, so pages are recorded by position even when the image is absent.
                strSQL = "SELECT ImageID FROM Images WHERE DocID = " & lngDocID & " AND PageNumber = " & lngPageCount
                cmdDest.CommandText = strSQL

                ' Appending "" maps a missing row to an empty string, which Val turns into zero,
                ' meaning no image record exists for that page.
                lngImageID = CInt(Val(cmdDest.ExecuteScalar & ""))
                If lngImageID = 0 Then
                    If lngDocID > 0 Then
                        strSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) " & _
                                 "VALUES (" & _
                                        lngDocID & ", @RelativePath, @FileName, " & _
                                        lngPageCount & ")"
                        cmdDest.CommandText = strSQL
                        ' Parameters are cleared before and after because cmdDest is reused for
                        ' plain-text statements that must not carry stale parameters.
                        cmdDest.Parameters.Clear()
                        cmdDest.Parameters.AddWithValue("@RelativePath", strDeptFoldered)
                        cmdDest.Parameters.AddWithValue("@FileName", strDocFile)
                        cmdDest.ExecuteNonQuery()
                        cmdDest.Parameters.Clear()
                    Else
                        WriteLogEntry("No document found for file " & strImagePath & strImageFile)
                    End If
                Else
                    WriteLogEntry("Image record already exists for " & strImagePath & strImageFile)
                End If

            Else

                ' Book page numbers select the source files, but stored pages are renumbered from
                ' 1. For example, range 12-15 maps "B 0012.tif" to "B 0015.tif" onto doc-0001 to
                ' doc-0004. If the lower bound exceeds the upper, such as 12 with an unparsable
                ' upper bound of 0, no page is processed.
                For lngImageOrder = intMinPage To intMaxPage

                    lngPageCount = lngPageCount + 1

                    strFileBook = strBook & " " & lngImageOrder.ToString.PadLeft(4, "0"c)

                    strImageFile = strFileBook & ".tif"

                    strDocFile = strDocumentNumber & "-" & lngPageCount.ToString.PadLeft(4, "0"c) & ".tif"

                    For Each fi In objImages.GetFiles("*.tif", SearchOption.AllDirectories)

                        If fi.Name = strImageFile Then

                            '-----------------------------------------------------------------------------------
                            '   Copy the page to the document folder
                            '-----------------------------------------------------------------------------------

                            If radCopy.Checked Then

                                If File.Exists(strDestPath & "\" & strDocFile) Then
                                    Try
                                        File.Copy(fi.FullName, strDestPath & "\" & strDocFile, True)
                                    Catch ex As Exception
                                        WriteLogEntry("Overwriting file " & strDocFile & " failed: " & ex.Message)
                                    End Try
                                Else
                                    File.Copy(fi.FullName, strDestPath & "\" & strDocFile, True)
                                End If
                            Else
                                If radCopySkip.Checked Then
                                    Try
                                        File.Copy(fi.FullName, strDestPath & "\" & strDocFile)
                                    Catch ex As Exception
                                        WriteLogEntry(strDocFile & " image file already exists")
                                    End Try
                                Else
                                    Try
                                        File.Move(fi.FullName, strDestPath & "\" & strDocFile)
                                    Catch ex As Exception
                                        WriteLogEntry(strDocFile & " image file could not be moved: " & ex.Message)
                                    End Try
                                End If
                            End If

                            Exit For
                        End If

                    Next

                    ' Each page in the range gets the same existence check as the single-page
                    ' path, keyed on the document and its renumbered page position.
                    strSQL = "SELECT ImageID FROM Images WHERE DocID = " & lngDocID & " AND PageNumber = " & lngPageCount
                    cmdDest.CommandText = strSQL

                    ' A missing ImageID turns into zero in the same way as in the single-page
                    ' path.
                    lngImageID = CInt(Val(cmdDest.ExecuteScalar & ""))

                    If lngImageID = 0 Then

                        If lngDocID > 0 Then

                            strSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) " & _
                                     "VALUES (" & _
                                            lngDocID & ", @RelativePath, @FileName, " & _
                                            lngPageCount & ")"
                            cmdDest.CommandText = strSQL
                            cmdDest.Parameters.Clear()
                            cmdDest.Parameters.AddWithValue("@RelativePath", strDeptFoldered)
                            cmdDest.Parameters.AddWithValue("@FileName", strDocFile)
                            cmdDest.ExecuteNonQuery()
                            cmdDest.Parameters.Clear()

                        Else
                            WriteLogEntry("No document found for file " & strImagePath & strImageFile)
                        End If
                    Else
                        WriteLogEntry("Image record already exists for " & strImagePath & strImageFile)
                    End If

                Next

            End If

        Loop
        ' The reader is closed before the commands are disposed. Both connections are left open
        ' for the caller to manage.
        dtrPages.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdSrc2.Dispose()


    End Sub

#End Region


#End Region

End Class
