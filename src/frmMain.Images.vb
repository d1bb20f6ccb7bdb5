' These routines migrate TIFF page images into a resource folder whose root is read from the
' destination SQL Server Options table, and record each page in the Images table.
' ConvertImagesGarsatra works from rows of the source none_Instruments table. For each row it
' builds a zero-padded search number, finds or creates the matching destination document, then
' looks for files named <search number>-<page>.tif in the SplitImages subfolder. ConvertImages
' works from the files instead, splitting each file name into a document number and page and
' storing the record through DataController.Images.StoreImage. Both read the copy, copy-skip and
' move radio buttons, the department combo box and the image folder text box, and they set
' mWarning when they stop early for missing input.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set for each record in ConvertImagesGarsatra to the page count parsed from the Page column,
    ''' and reset to 0 before each parse; it is public, so the last record's value stays readable
    ''' after the run.
    ''' </summary>
    Public iActualPageCount As Integer

    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtSrcDatabase As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Used only by btnSrcFile_Click, which copies just the chosen file's name, without its folder,
    ''' into txtSrcDatabase.
    ''' </summary>
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog

#Region "Images"

    Public Sub ConvertImagesGarsatra(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        '----------------------------------------------------------------------
        ' Converts the images for each record in the Source database.
        ' Requires both a source (the original database) and destination 
        ' (the ODBC connection to the database on a SQL Server) connection.
        ' Hard-coded: image file extension.
        '----------------------------------------------------------------------
        Dim iDocNum As Integer
        Dim iDocID As Integer
        Dim iResourceID As Integer
        Dim iInstID As Integer
        Dim iCount As Integer
        Dim iActualCount As Integer
        Dim iResult As Integer
        Dim iDeptID As Integer
        Dim iImageID As Integer

        Dim sResourcePath As String
        Dim sInstCode As String
        Dim sSourcePath As String
        Dim sSourceFolder As String
        Dim sImageTitle As String
        Dim sImageFileName As String
        Dim sDeptName As String
        Dim sTargetPath As String
        Dim sSQL As String
        Dim sBook As String
        Dim sPage As String
        Dim sStartPage As String
        Dim sEndPage As String
        Dim sImageFolder As String
        Dim sValidFileName As String
        Dim sMigrateCmd As String
        Dim sTemp As String
        Dim sPageNumber As String
        Dim sRelativePath As String
        Dim sMessageBoxText As String
        Dim sDocDate As String

        Dim ad As New SqlClient.SqlCommand
        Dim adInstr As New OleDbCommand
        Dim adImages As New OleDbCommand
        Dim dirSource As IO.DirectoryInfo
        Dim daSource As New OleDb.OleDbDataAdapter
        Dim dirSourceLoc As IO.DirectoryInfo
        Dim rdr As OleDbDataReader
        Dim dt As New DataTable
        Dim dtDocDate As DateTime
        Dim dtTemp As DateTime
        Dim iRecordCount As Integer
        Dim iImageCount As Integer
        Dim iResourceCount As Integer
        Dim iInstCount As Integer
        Dim iPageCount As Integer
        Dim iPage As Integer
        Dim dr As DataRow
        Dim sRealFileName As String
        Dim sTargetFolder As String
        Dim sSourceFile As String

        Dim sYear As String
        Dim sMmdd As String
        Dim sFeeNumber As String
        Dim sSearchNumber As String
        Dim sFileDate As String
        Dim sFileNumber As String

        Dim strYrFiled As String
        Dim strMmddFiled As String
        Dim StrFileNum As String

        Dim sTargetFileName As String = ""

        iImageCount = 0

        ' One SqlCommand is reused for every destination statement, so each step below sets
        ' CommandText again, and the Images insert clears Parameters before and after its use.
        ad.Connection = conDest
        adInstr.Connection = conSrc
        adImages.Connection = conSrc

        ' Cleared at the start so that callers see True only when this run stopped early for
        ' missing input.
        mWarning = False

        ' Ensure destination folder is specified and closed with slash -------------------------------
        If txtSrcImages.Text = "" Then
            ' An empty folder box ends the run here, before any database query or file work.
            MessageBox.Show("Please enter the path to the image folder.")
            txtSrcImages.Focus()
            mWarning = True
            Exit Sub
        Else
            sImageFolder = txtSrcImages.Text
            ' The trailing backslash lets plain concatenation build paths; for example "D:\img"
            ' becomes "D:\img\" and sSourcePath becomes "D:\img\SplitImages\".
            If Not sImageFolder.EndsWith("\") Then
                sImageFolder = sImageFolder & "\"
            End If
            sSourcePath = sImageFolder & "SplitImages\"
        End If

        ' The department name becomes the first segment of every target path; for new documents it
        ' is read again from the combo box below.
        sDeptName = cboDepartments.Text

        ' Get resource path from Talvotec destination ------------------------------------------------
        ' by default all images are stored on the server.
        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        ad.CommandText = sSQL
        ' ExecuteScalar's result is joined as text, so a resource_path of "E:\Res" gives
        ' "E:\Res\Images\".
        sResourcePath = ad.ExecuteScalar & "\Images\"

        ' get list of records to convert ---------------------------------------------------------------
        sSQL = "SELECT YearFiled, MmddFiled, FeeNum, DateFiled, Book, Page, Qty FROM none_Instruments WHERE Book <> '' AND Page <> '' ORDER BY Book, Page"
        ' A NULL Book or Page also fails the <> '' test under SQL comparison rules, so every row
        ' read has both values, and rows come back in text order of Book, then Page.
        adInstr.CommandText = sSQL
        daSource.SelectCommand = adInstr
        daSource.Fill(dt)

        ' The DataTable is filled only to count the rows; the loop below reads a second execution
        ' of the same command through a reader.
        iRecordCount = dt.Rows.Count

        rdr = adInstr.ExecuteReader()

        While rdr.Read
            ' actual information from source database ------------------------------------------------------
            ' This data is used to figure out which TalvoTec document should get this
            ' image, and which file to pick up.

            sYear = "" : If Not IsDBNull(rdr("YearFiled")) Then sYear = Trim(rdr("YearFiled"))
            ' For YearFiled "1998", MmddFiled "312" and FeeNum "4521" the search number is "1998"
            ' & "0312" & "000004521", which gives "19980312000004521". Apostrophes are stripped
            ' from FeeNum first, and sFeeNumber only holds the column name.
            sMmdd = "" : If Not IsDBNull(rdr("MmddFiled")) Then sMmdd = Trim(rdr("MmddFiled"))
            sFeeNumber = "FeeNum" : sFileNumber = "" : If Not IsDBNull(rdr(sFeeNumber)) Then sFileNumber = Trim(rdr(sFeeNumber)) : sFileNumber = sFileNumber.Replace("'", "")
            sSearchNumber = sYear.PadLeft(4, "0") & sMmdd.PadLeft(4, "0") & sFileNumber.PadLeft(9, "0")

            If Not IsDBNull(rdr("DateFiled")) Then dtDocDate = CDate(rdr("DateFiled")) Else dtDocDate = DateValue("1/1/1900")
            ' SQL Server datetime cannot hold years before 1753, so those dates fall back to
            ' 1/1/1900, as does a missing DateFiled. Dates with a year after the current one fall
            ' back the same way.
            If Year(dtDocDate) < 1753 Or Year(dtDocDate) > Year(Now) Or Not IsDate(dtDocDate) Then dtDocDate = DateValue("1/1/1900")
            ' The lookup uses both the search number and the cleaned filing date; a result of 0 is
            ' what sends the record into the document creation branch below.
            iDocID = GetDocID(conDest, sSearchNumber, dtDocDate)

            ' Appending "" turns a NULL Qty into "", and Val then gives 0, as it does for text
            ' that is not numeric; a count of 0 or 1 takes the single-page branch.
            iPageCount = Val(rdr("Qty") & "")

            sBook = Trim(rdr("Book"))
            sPage = Trim(rdr("Page"))
            ' Thousands separators are removed, so "1,204" becomes "1204" for IsNumeric and Val
            ' and in the book-page file name.
            sPage = sPage.Replace(",", "")
            ' These values are cleared for every record so that a range parsed for one row never
            ' carries over to the next.
            sStartPage = "" : sEndPage = "" : sSourceFolder = ""
            iPage = 0 : iActualPageCount = 0

            ' Only multi-page records parse a range. For Page "12-14", sStartPage is "12" and
            ' sEndPage is "14", so iPage is 12 and iActualPageCount is 3.
            If iPageCount > 1 Then
                ' image file name data goes from page number -----------------------------------------------
                ' (sStartPage) to talvotec filename (sEndPage) which is YYYYMMDD-###.TIF

                If sPage.Contains("-") Then
                    ' The start is the text before the first hyphen and the end is the text after
                    ' the last one, so "12-14-16" gives 12 and 16. A Page with no hyphen leaves
                    ' both empty, and both iPage and iActualPageCount stay 0.
                    sStartPage = sPage.Substring(0, sPage.IndexOf("-"))
                    sEndPage = sPage.Substring(sPage.LastIndexOf("-") + 1, sPage.Length - (sPage.LastIndexOf("-") + 1))
                End If

                If IsNumeric(sStartPage) Then iPage = Val(sStartPage)
                ' Only the end has to be numeric; a reversed range such as "14-12" yields -1, and
                ' the page loop then runs no times.
                If IsNumeric(sEndPage) Then iActualPageCount = Val(sEndPage) - iPage + 1
            Else
                ' A single-page record starts at Page and has one page.
                sStartPage = sPage
                ' A page that is not numeric, such as "A", leaves iActualPageCount at 0.
                If IsNumeric(sStartPage) Then iPage = Val(sStartPage) : iActualPageCount = 1
            End If

            ' For Book "12" and Page "34" the expected book-page file is "12 34.tif", which is
            ' searched for in the top level of the image folder.
            sPageNumber = sBook & " " & sPage

            sRealFileName = sPageNumber & ".tif"
            sTargetFileName = sRealFileName
            ' actual filename is book and page
            dirSourceLoc = New IO.DirectoryInfo(sImageFolder)

            ' The new document has the same search number, so the lookup after the insert can find
            ' it; it gets the current department, the filing date as its record date and creator
            ' ID 1.
            If iDocID = 0 Then
                ' need to insert a document here since there's no data in the values. ----------------
                ' It takes the filing's date, the one looked up above.
                sDocDate = dtDocDate.ToShortDateString

                sDeptName = cboDepartments.Text
                iDeptID = GetDepartmentID(conDest, sDeptName)
                ' Every date goes into the SQL as text in the current culture's short date and
                ' long time formats, so the server has to be able to parse that format.
                sSQL = "INSERT INTO Documents ([DocNumber], [DepartmentID], [RecordDateTime], [CreateDateTime], [CreatorID], [LastModDateTime]) " & _
                    "VALUES ('" & SqlSafe(sSearchNumber) & "', " & _
                    iDeptID & ", '" & _
                    sDocDate & "', '" & Now.ToShortDateString & " " & Now.ToLongTimeString & "', " & _
                    1 & ", '" & Now.ToShortDateString & " " & Now.ToLongTimeString & "')"
                ad.CommandText = sSQL
                ad.ExecuteNonQuery()

                ' This second lookup omits the date and retrieves the ID of the row just inserted;
                ' every later insert for this record depends on it.
                iDocID = GetDocID(conDest, sSearchNumber)

                ' A failure to write either EventLog entry is only logged with the search number,
                ' so the document stays in place and conversion goes on.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
            "VALUES ('Document Converted', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
            "'Document was created via image conversion.', " & _
            2 & ", " & _
            iDocID & ", '" & GetMachineName() & "')"
                ad.CommandText = sSQL
                Try
                    ad.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry(sSearchNumber & "> " & ex.Message)
                End Try

                ' Now add a log entry for the workflow tasker.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [WorkflowTaskID]) " & _
            "VALUES ('Created', " & 1 & ", '" & DateValue("1/1/1900") & "', " & _
            "'Document created.', " & _
            2 & ", " & _
            iDocID & _
            ", " & 1 & ")"
                ad.CommandText = sSQL
                Try
                    ad.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogEntry(sSearchNumber & "> " & ex.Message)
                End Try

                ' The IMAGE ONLY instrument is created only when the lookup returns 0, and it is
                ' then read back so that iInstID holds the new row's ID.
                iInstID = GetInstIDByCode(conDest, "IMAGE ONLY")
                If iInstID = 0 Then
                    ' Create an image only instrument then. -------------------------------
                    sSQL = "INSERT INTO Instruments ([Name], [Code], [IsDocumentType], [Active], [CanRelease])" & _
                    " VALUES ('IMAGE ONLY', " & _
                    "'IMAGE', " & _
                    1 & ", " & _
                    1 & ", " & _
                    0 & ")"
                    ad.CommandText = sSQL
                    ad.ExecuteNonQuery()
                    iInstID = GetInstIDByCode(conDest, "IMAGE ONLY")
                End If

                ' This links the new document to the instrument and carries the source Book and
                ' Page as the primary instrument entry.
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
            "VALUES (" & iDocID & ", " & _
            iInstID & ", '" & _
            SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & _
            1 & ")"
                ad.CommandText = sSQL
                ad.ExecuteNonQuery()
            End If

            ' The record date is read back from the destination for both found and new documents,
            ' so the folder follows the stored date rather than DateFiled.
            dtDocDate = GetRecordDate(conDest, iDocID)

            ' In the format string, "\\" is an escaped literal backslash, so 12 March 1998 gives
            ' "1998\Mar\12" (month abbreviation per culture), and the path becomes
            ' "<department>\1998\Mar\12".
            sTargetPath = sDeptName & "\" & Format(dtDocDate, "yyyy\\MMM\\dd")
            sValidFileName = sPageNumber

            sSourceFile = sSourcePath & sPageNumber & ".tif"

            ' The target folder is created before any file is found, so a record with no images
            ' still leaves an empty dated folder.
            sTargetFolder = sResourcePath & sTargetPath
            If Not IO.Directory.Exists(sTargetFolder) Then
                ' Create the folder.
                IO.Directory.CreateDirectory(sTargetFolder)
            End If

            UpdateStatus("Converting images for doc " & sSearchNumber, False)

            ' The book-page file is matched without regard to case in the image folder's top level
            ' only. A match such as "D:\img\12 34.tif" sets sSourceFolder to "D:\img". That value
            ' has no trailing slash, so the Replace leaves it non-empty, and that non-empty value
            ' marks the record as found for the final log check.
            If dirSourceLoc.Exists Then
                For Each filSource As IO.FileInfo In dirSourceLoc.GetFiles("*.*", IO.SearchOption.TopDirectoryOnly)
                    If filSource.Name.ToUpper = sRealFileName.ToUpper Then
                        sSourceFile = filSource.FullName
                        sSourceFolder = sSourceFile.Substring(0, sSourceFile.LastIndexOf("\"))
                        sSourceFolder = sSourceFolder.Replace(sImageFolder, "")
                        If Not sSourcePath.EndsWith("\") Then sSourcePath = sSourcePath & "\"
                        If Not IO.Directory.Exists(sSourcePath) Then
                            IO.Directory.CreateDirectory(sSourcePath)
                        End If
                        Exit For
                    End If
                Next
            End If

            ' sSourcePath is always set from the folder text earlier, so this block runs for every
            ' record, and page files are looked for in SplitImages whether or not the book-page
            ' file was found.
            If Not sSourcePath & "" = "" Then
                dirSource = New IO.DirectoryInfo(sSourcePath)

                iCount = 0

                ' After this block the page loop runs up to iActualPageCount. With Qty 3 and Page
                ' "12-14", nothing is logged and 3 page names are tried.
                If iPageCount < iActualPageCount Then
                    WriteLogEntry(sSearchNumber & " has " & (iActualPageCount - iPageCount) & " more images than indicated in the database.")
                    iPageCount = iActualPageCount
                ElseIf iPageCount > iActualPageCount Then
                    WriteLogEntry(sSearchNumber & " has " & (iPageCount - iActualPageCount) & " fewer images than indicated in the database.")
                    iPageCount = iActualPageCount
                End If

                ' run through each individual image which matches this filename and store.
                ' multiple pages are 1..n images or per instrument, named 'filename-####.tif'
                For iInc As Integer = 1 To iPageCount
                    ' Page names run from 1 to n, as in "19980312000004521-0002.tif", and iPage
                    ' takes that loop index rather than a book page number.
                    sImageFileName = sSearchNumber & "-" & iInc.ToString.PadLeft(4, "0") & ".tif"
                    iPage = iInc
                    ' The folder is listed again for each page, and the name test here is
                    ' case-sensitive, unlike the book-page search above.
                    For Each filSource As IO.FileInfo In dirSource.GetFiles("*.*", IO.SearchOption.TopDirectoryOnly)
                        If filSource.Name = sImageFileName Then
                            iCount = iCount + 1 ' we can count actual files for logging later on.
                            If IO.File.Exists(filSource.FullName) Then
                                ' In copy mode an existing target is overwritten. If the overwrite
                                ' fails, Exit For leaves the scan for this page before the Images
                                ' row is written.
                                If radCopy.Checked Then
                                    If IO.File.Exists(sTargetFolder & "\" & sImageFileName) Then
                                        Try
                                            ' file transfer info to destination.
                                            IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sImageFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageFileName & " failed: " & ex.Message)
                                            Exit For
                                        End Try
                                    Else
                                        ' This copy has no Try, so an exception raised here leaves
                                        ' the method.
                                        IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sImageFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    ' Copy the file, but do not delete the original file. -----------
                                    Try
                                        ' In copy-skip mode an existing target makes Copy throw;
                                        ' that is logged as already existing, and the Images row
                                        ' is still checked and added below.
                                        IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageFileName & " image file already exists")
                                    End Try

                                Else
                                    ' Move the file, and delete the orignal file. -------------------
                                    Try
                                        ' If the move fails, the page is still recorded only when
                                        ' a file with that name already exists in the target
                                        ' folder.
                                        IO.File.Move(filSource.FullName, sTargetFolder & "\" & sImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageFileName & " image file could not be moved: " & ex.Message)
                                        If Not IO.File.Exists(sTargetFolder & "\" & sImageFileName) Then Exit For
                                    End Try

                                End If

                                ' Add image to the database if not already there. Requires docid first.
                                sSQL = "SELECT ImageID FROM Images WHERE DocID = " & iDocID & " AND PageNumber = " & iPage
                                ad.CommandText = sSQL
                                ' Appending "" and applying Val turns a missing row into 0, which
                                ' means the page is not yet recorded for this document.
                                iImageID = Val(ad.ExecuteScalar & "")
                                If iImageID = 0 Then
                                    ' Image not in database ----------------------------------
                                    If iDocID > 0 Then
                                        ' The path and file name are sent as parameters, while the
                                        ' document ID and page number are built into the SQL text
                                        ' as numbers.
                                        sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber])" & _
                                            " VALUES (" & iDocID & ", @RelativePath, @FileName, " & iPage & ")"
                                        ad.CommandText = sSQL
                                        ad.Parameters.Clear()
                                        ad.Parameters.AddWithValue("@RelativePath", sTargetPath)
                                        ad.Parameters.AddWithValue("@FileName", sImageFileName)
                                        ad.ExecuteNonQuery()
                                        ad.Parameters.Clear()
                                    Else
                                        ' iDocID can still be 0 here only when neither the first
                                        ' lookup nor the one after the document insert found a
                                        ' document.
                                        WriteLogEntry("No document found for file " & filSource.FullName)
                                    End If
                                Else
                                    WriteLogEntry("Image record already exists for " & filSource.FullName)
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' update actual image count.
            If "" & sSourceFolder = "" Then
                WriteLogEntry(sSearchNumber & " no image file " & sValidFileName & " was found in the source directory.")
            ElseIf iCount < iPageCount Then
                WriteLogEntry(sSearchNumber & " has fewer images from file " & sValidFileName)
            End If

        End While

        ' Closing the reader releases the source connection for other commands.
        rdr.Close()
        ad.Dispose()
        adInstr.Dispose()
        adImages.Dispose()
        rdr = Nothing
    End Sub

    ''' <summary>
    ''' Unlike ConvertImagesGarsatra, this method is driven by the files themselves. Each file name
    ''' gives a document number and page, the document is looked up within the selected department,
    ''' the file is placed under that document's dated folder, and its record is stored through
    ''' DataController.Images.StoreImage. Failures on one file are logged, and the loop moves on to
    ''' the next file.
    ''' </summary>
    Public Sub ConvertImages(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        '----------------------------------------------------------------------
        ' Converts the images for each record in the Source database.
        ' Requires both a source (the original database) ODBC connection and destination
        ' (the ODBC connection to the database on a SQL Server) connection.
        '----------------------------------------------------------------------
        Dim iDocNum As Integer
        Dim iDocID As Integer
        Dim iResourceID As Integer
        Dim iInstID As Integer
        Dim iCount As Integer
        Dim iActualCount As Integer
        Dim iResult As Integer
        Dim iDeptID As Integer
        Dim iPage As Integer

        Dim sImageFolder As String
        Dim sResourcePath As String
        Dim sInstCode As String
        Dim sSourcePath As String
        Dim sSourceFolder As String
        Dim sPageNumber As String
        Dim sImageFileName As String
        Dim sDeptName As String
        Dim sTargetPath As String
        Dim sSQL As String
        Dim sDocNumber As String
        Dim searchOption As IO.SearchOption

        Dim adSource As New Odbc.OdbcCommand
        Dim ad As New SqlClient.SqlCommand
        Dim dirSource As IO.DirectoryInfo
        Dim daSource As New Odbc.OdbcDataAdapter
        Dim dirSourceLoc As IO.DirectoryInfo
        Dim rdr As Odbc.OdbcDataReader
        Dim dt As New DataTable
        Dim dtDocDate As String
        Dim iRecordCount As Integer
        Dim iImageCount As Integer
        Dim iResourceCount As Integer
        Dim iInstCount As Integer
        Dim iPageCount As Integer
        Dim dr As DataRow
        Dim sRealFileName As String
        Dim sTargetFolder As String
        Dim sSourceFile As String
        Dim imgRecord As ConversionStorage.Domain.Image

        adSource.Connection = conSrc
        ad.Connection = conDest

        mWarning = False

        ' Ensure image folder is closed with slash -------------------------------
        sImageFolder = txtSrcImages.Text

        ' There is no empty check here, so an empty box becomes "\" and the listing below uses
        ' that path.
        If Not sImageFolder.EndsWith("\") Then sImageFolder = sImageFolder & "\"
        ' lookup resource path.
        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        ad.CommandText = sSQL
        sResourcePath = ad.ExecuteScalar & "\Images\"

        ' Verify that something is actually in the department list ----------------------------------
        sDeptName = cboDepartments.Text & ""
        ' A department is required because its ID scopes every document lookup and its name heads
        ' every target path; it is read once for the whole run.
        If String.IsNullOrEmpty(sDeptName) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        Else
            iDeptID = GetDepartmentID(conDest, sDeptName)
        End If

        dirSource = New IO.DirectoryInfo(sImageFolder)

        ' Checking chkSearch makes the listing include all subfolders; otherwise only the top
        ' level is read.
        If chkSearch.Checked Then
            searchOption = IO.SearchOption.AllDirectories
        Else
            searchOption = IO.SearchOption.TopDirectoryOnly
        End If

        ' Every file is taken, whatever its extension, and the file name is the only input that
        ' decides where the file goes.
        For Each filSource As IO.FileInfo In dirSource.GetFiles("*.*", searchOption)
            ' A page file is named <DocNumber>-<page, four digits>.tif and keeps its name in the
            ' document's folder, <department>\yyyy\MMM\dd of its record date.
            sRealFileName = filSource.Name
            sImageFileName = sRealFileName
            ' For "19980312000004521-0002.tif", iPage is Val("0002"), which is 2, and the document
            ' number is "19980312000004521". Without a hyphen, InStrRev returns 0, so Mid reads
            ' the whole name, Val usually gives 0, and the name stays whole.
            sDocNumber = IO.Path.GetFileNameWithoutExtension(sRealFileName)
            iPage = Val(Mid(sDocNumber, InStrRev(sDocNumber, "-") + 1))
            If InStrRev(sDocNumber, "-") > 0 Then sDocNumber = Strings.Left(sDocNumber, InStrRev(sDocNumber, "-") - 1)
            ' This lookup takes the department ID rather than a date, so the same number in
            ' another department is not matched.
            iDocID = GetDocID(conDest, sDocNumber, iDeptID)
            ' The folder uses the same "<department>\yyyy\MMM\dd" pattern as
            ' ConvertImagesGarsatra, taken from the document's stored record date.
            sTargetPath = sDeptName & "\" & Format(GetRecordDate(conDest, iDocID), "yyyy\\MMM\\dd")
            sTargetFolder = sResourcePath & sTargetPath
            If Not IO.Directory.Exists(sTargetFolder) Then IO.Directory.CreateDirectory(sTargetFolder)

            If IO.File.Exists(filSource.FullName) Then
                If radCopy.Checked Then
                    ' Here a failed overwrite uses Continue For, so that file gets no image record
                    ' and the loop moves on to the next file.
                    If IO.File.Exists(sTargetFolder & "\" & sRealFileName) Then
                        Try
                            ' file transfer info to destination.
                            IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sRealFileName, True)
                        Catch ex As Exception
                            WriteLogEntry("Overwriting file " & sRealFileName & " failed: " & ex.Message)
                            Continue For
                        End Try
                    Else
                        IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sRealFileName, True)
                    End If
                ElseIf radCopySkip.Checked Then
                    Try
                        IO.File.Copy(filSource.FullName, sTargetFolder & "\" & sRealFileName)
                    Catch ex As Exception
                        WriteLogEntry(sRealFileName & " image file already exists")
                    End Try
                Else
                    Try
                        IO.File.Move(filSource.FullName, sTargetFolder & "\" & sRealFileName)
                    Catch ex As Exception
                        WriteLogEntry(sRealFileName & " image file could not be moved: " & ex.Message)
                        ' A failed move still leads to storing the record when a same-named file
                        ' is already in the target folder.
                        If Not IO.File.Exists(sTargetFolder & "\" & sRealFileName) Then Continue For
                    End Try
                End If
            Else
                ' A listed file that no longer exists is logged, but its image record is still
                ' stored below.
                WriteLogEntry(sDocNumber & "> File not found: " & filSource.FullName)
            End If

            Try
                ' The record holds the target-relative path and the unchanged file name, so the
                ' stored name matches the copied file; any error in building or storing it is
                ' logged for that file only.
                imgRecord = New ConversionStorage.Domain.Image With {.DocID = iDocID, .RelativePath = sTargetPath, .FileName = sImageFileName, .PageNumber = iPage}
                ConversionStorage.DataController.Images.StoreImage(imgRecord)
            Catch ex As Exception
                WriteLogEntry(sImageFileName & " exception occurred working with image: " & ex.Message)
            End Try

        Next

        adSource.Dispose()
        ad.Dispose()

    End Sub


    ''' <summary>
    ''' Departments are reloaded whenever the destination database box loses focus, and any error is
    ''' discarded, so typing an unusable value shows nothing and leaves the list as it was.
    ''' </summary>
    Private Sub txtDestDatabase_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtDestDatabase.Leave
        Try
            LoadDepartments()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The chosen folder goes into txtSrcImages, which both conversion routines read as their image
    ''' root.
    ''' </summary>
    Private Sub btnImageBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImageBrowse.Click
        If Me.dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub radMove_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radMove.CheckedChanged

    End Sub

    Private Sub btnSrcFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSrcFile.Click
        If dlgFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' SafeFileName holds only the name and extension, so the chosen file's folder is not
            ' placed in the box.
            txtSrcDatabase.Text = dlgFile.SafeFileName
        End If
    End Sub
#End Region

End Class
