' Moves rows and scanned images from a set of comma-delimited text exports into the destination
' database. Each Convert routine opens one export through an ODBC reader and walks it row by row.
' It normalises fields such as document numbers and nine-digit zips and issues one INSERT for each
' row it accepts, reporting progress through UpdateStatus and logging problem rows through
' WriteLogEntry. Customers go to an OLE DB connection and the other tables to SQL Server.
' ConvertRelatedDocs and ConvertAssessorNumbers resolve document numbers through GetDocID and log
' and skip rows that resolve to no document. The image routine also copies index files, writes
' schema.ini and moves TIF files into dated folders.
Imports System.Deployment.Application
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Source image folder typed by the user; ConvertImagesQuateVex reads its text as the root to
    ''' scan for .000 index files and TIF images.
    ''' </summary>
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Reads each customer row from rcabr.txt and writes it twice on the OLE DB destination, once
    ''' to Customers and once to PartyLookup. New customers start with Credit and Debit at 0 and
    ''' with Active and PrintReturnLabels at 1, and the source code is kept in ExternalID.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As OdbcConnection, ByVal conDest As OleDb.OleDbConnection)
        Dim cmd As New OdbcCommand()
        Dim cmdDest As New OleDb.OleDbCommand()
        Dim strSql As String
        Dim drSrc As OdbcDataReader
        Dim strCustName As String
        Dim strAddress1 As String
        Dim strAddress2 As String
        Dim strCity As String
        Dim strState As String
        Dim strZip As String
        Dim strCustCode As String

        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        strSql = "SELECT * FROM rcabr.txt"
        cmd.CommandText = strSql
        drSrc = cmd.ExecuteReader()

        While drSrc.Read
            ' Concatenating with an empty string turns a DBNull column into "", so the SqlSafe
            ' calls below get a string.
            strCustName = drSrc.Item("CustName") & ""
            strAddress1 = drSrc.Item("Address1") & ""
            strAddress2 = drSrc.Item("Address2") & ""
            strCity = drSrc.Item("City") & ""
            strState = drSrc.Item("State") & ""
            If drSrc.Item("Zip") IsNot DBNull.Value Then
                strZip = Trim(drSrc.Item("Zip"))
            Else
                strZip = ""
            End If
            ' A nine-character zip is split into ZIP+4 form, e.g. 123456789 becomes 12345-6789.
            ' Other lengths over five are logged and kept as read, and zips of five or fewer
            ' characters pass unchanged.
            If strZip.Length > 5 Then
                If strZip.Length = 9 Then
                    strZip = strZip.Substring(0, 5) & "-" & Strings.Right(strZip, 4)
                Else
                    WriteLogEntry("Invalid zip code " & strZip & " for " & strCustName)
                End If
            End If
            strCustCode = Trim(drSrc.Item("CustCode") & "")
            UpdateStatus("Converting customer " & strCustName, False)

            strSql = "INSERT INTO Customers ([Name], [Address1], [Address2], [City], [State], [Zip], " & _
                              "[Credit], [Debit], [Active], [PrintReturnLabels], [ExternalID] ) " & _
                              "VALUES ('" & SqlSafe(strCustName) & "', '" & SqlSafe(strAddress1) & "', '" & _
                              SqlSafe(strAddress2) & "', '" & SqlSafe(strCity) & "', '" & SqlSafe(strState) & _
                              "', '" & SqlSafe(strZip) & "', " & 0 & ", " & 0 & ", " & 1 & ", " & 1 & _
                              ", '" & SqlSafe(strCustCode) & "')"

            cmdDest.CommandText = strSql
            cmdDest.ExecuteNonQuery()
            ' The truncation comes after the Customers insert, so ExternalID keeps the full code
            ' while PartyLookup gets at most six characters, e.g. ABCDEFGH becomes ABCDEF.
            If strCustCode.Length > 6 Then
                WriteLogEntry("Truncated PartyCode " & strCustCode & " for " & _
                              strCustName & " to six characters")
                strCustCode = strCustCode.Substring(0, 6)
            End If

            strSql = "INSERT INTO PartyLookup ([PartyName], [Address1], [Address2], [City], [State], [Zip], " & _
                              "[PartyCode] ) " & _
                              "VALUES ('" & SqlSafe(strCustName) & "', '" & SqlSafe(strAddress1) & "', '" & _
                              SqlSafe(strAddress2) & "', '" & SqlSafe(strCity) & "', '" & SqlSafe(strState) & _
                              "', '" & SqlSafe(strZip) & "', '" & SqlSafe(strCustCode) & "')"
            cmdDest.CommandText = strSql
            cmdDest.ExecuteNonQuery()
        End While
        drSrc.Close()

        cmd.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Reads address rows from rcgrna.txt and resolves each to a party through the document number
    ''' and GRec. It then adds one PartyAddresses row for each usable address. Rows that resolve to
    ''' party 0 are logged instead of inserted.
    ''' </summary>
    Public Sub ConvertPartyAddresses(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmd As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim strDocNumber As String
        Dim drSrc As OdbcDataReader
        Dim lDocID As Integer
        Dim lPartyID As Integer
        Dim strAddress1 As String
        Dim strAddress2 As String
        Dim strCity As String
        Dim strState As String
        Dim strZip As String
        Dim nGFlag As Integer
        Dim nGRec As Integer
        Dim adpt As New OdbcDataAdapter()
        Dim tbl As New DataTable()

        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        strSql = "SELECT * FROM rcgrna.txt"
        cmd.CommandText = strSql
        drSrc = cmd.ExecuteReader()

        While drSrc.Read
            strDocNumber = drSrc.Item("DocNumber") & ""
            ' Numeric document numbers go through Val so leading zeros drop, e.g. 000123 becomes
            ' 123, before the lookup in GetDocID.
            If IsNumeric(strDocNumber) Then
                strDocNumber = Val(strDocNumber).ToString()
            End If
            lDocID = GetDocID(conDest, strDocNumber)
            nGFlag = Val(drSrc.Item("GFlag") & "")
            nGRec = Val(drSrc.Item("GRec") & "")
            ' GRec is passed with the document ID to pick the party; a zero result sends the row
            ' to the log further down.
            lPartyID = GetPartyID(conDest, lDocID, nGRec)
            If drSrc.Item("Addr1") IsNot DBNull.Value Then
                strAddress1 = Trim(drSrc.Item("Addr1"))
            Else
                strAddress1 = ""
            End If
            If drSrc.Item("Addr2") IsNot DBNull.Value Then
                strAddress2 = Trim(drSrc.Item("Addr2"))
            Else
                strAddress2 = ""
            End If
            If drSrc.Item("City") IsNot DBNull.Value Then
                strCity = Trim(drSrc.Item("City"))
            Else
                strCity = ""
            End If
            If drSrc.Item("State") IsNot DBNull.Value Then
                strState = Trim(drSrc.Item("State"))
            Else
                strState = ""
            End If
            If drSrc.Item("Zip") IsNot DBNull.Value Then
                strZip = Trim(drSrc.Item("Zip"))
            Else
                strZip = ""
            End If
            ' Same ZIP+4 formatting as ConvertCustomers, but other lengths over five are kept
            ' without a log entry.
            If strZip.Length > 5 Then
                If strZip.Length = 9 Then
                    strZip = strZip.Substring(0, 5) & "-" & Strings.Right(strZip, 4)
                End If
            End If
            UpdateStatus("Converting party addresses for doc " & strDocNumber, False)

            If lPartyID <> 0 Then
                ' A row whose street lines, city and state are all blank, or whose zip is blank or
                ' the placeholder 00000-0000, inserts nothing.
                If (strAddress1 & strAddress2 & _
                    strCity & strState <> "") And _
                    (strZip <> "" And strZip <> "00000-0000") Then
                    strSql = "INSERT INTO PartyAddresses ([PartyID], [Address1], [Address2], [City], [State], " & _
                             "[Zip]) " & _
                             "VALUES (" & lPartyID & ", '" & SqlSafe(strAddress1) & "', '" & _
                             SqlSafe(strAddress2) & "', '" & SqlSafe(strCity) & "', '" & SqlSafe(strState) & _
                             "', '" & SqlSafe(strZip) & "')"
                    cmdDest.CommandText = strSql
                    ' An insert failure is logged and the loop moves on.
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLogEntry("Document " & strDocNumber & "> " & ex.Message)
                    End Try
                End If
            Else
                WriteLogEntry("Document " & strDocNumber & " had no grantee in Document Pro.")
            End If
        End While
        drSrc.Close()

        cmd.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Copies cross-reference rows from rcxrf.txt into RelatedDocs. DISTINCT on the pair keeps
    ''' duplicate source lines from producing duplicate links.
    ''' </summary>
    Public Sub ConvertRelatedDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand()
        Dim cmd As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim strDocNumber As String
        Dim drSrc As OdbcDataReader
        Dim lDocID As Integer
        Dim lRelatedDocID As Integer
        Dim strRelatedDocNum As String
        Dim adpt As New OdbcDataAdapter()
        Dim tbl As New DataTable()

        cmdSrc.Connection = conSrc
        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        strSql = "SELECT DISTINCT DocNumber, RelatedDocNum FROM rcxrf.txt"
        cmdSrc.CommandText = strSql
        drSrc = cmdSrc.ExecuteReader()

        While drSrc.Read
            strDocNumber = Trim(drSrc.Item("DocNumber") & "")
            If IsNumeric(strDocNumber) Then
                strDocNumber = Val(strDocNumber).ToString()
            End If
            If drSrc.Item("RelatedDocNum") IsNot DBNull.Value Then
                strRelatedDocNum = Trim(drSrc.Item("RelatedDocNum"))
                If IsNumeric(strRelatedDocNum) Then
                    strRelatedDocNum = Val(strRelatedDocNum).ToString()
                End If
            Else
                strRelatedDocNum = ""
            End If
            ' Both numbers go through the same Val normalisation before lookup. A blank related
            ' number is still looked up.
            lDocID = GetDocID(conDest, strDocNumber)
            lRelatedDocID = GetDocID(conDest, strRelatedDocNum)
            ' When the related document is found, its ID carries the link and the text number is
            ' blanked. When it is not found, the returned ID is stored and the number text keeps
            ' the reference.
            If lRelatedDocID > 0 Then
                strRelatedDocNum = ""
            End If
            UpdateStatus("Converting related docs " & strDocNumber, False)

            ' Only the owning document must exist. A row with no owning document is logged with
            ' both numbers, and nothing is inserted.
            If lDocID > 0 Then
                strSql = "INSERT INTO RelatedDocs ([RelatedDocID], [DocID], [RelatedDocNumber], " & _
                    "[PartialRelease], [FullRelease], [Released])" & _
                    "VALUES (" & lRelatedDocID & ", " & lDocID & ", '" & SqlSafe(strRelatedDocNum) & _
                    "', " & 0 & ", " & 0 & ", " & 0 & ")" 'prints reversed, changed so doc number stays the original and related doc number is actually the relationship simply for conversion
                cmdDest.CommandText = strSql
                cmdDest.ExecuteNonQuery()
            Else
                WriteLogEntry("DocNumber " & strDocNumber & " no document found for related doc " & _
                    strRelatedDocNum & ".")
            End If
        End While
        drSrc.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Copies parcel numbers from rcpcl.txt into AssessorNumbers for each document found, with
    ''' FromReceipt set to 0.
    ''' </summary>
    Public Sub ConvertAssessorNumbers(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand()
        Dim cmd As New OdbcCommand()
        Dim cmdDest As New SqlClient.SqlCommand()
        Dim strSql As String
        Dim strDocNumber As String
        Dim drSrc As OdbcDataReader
        Dim lDocID As Integer
        Dim strParcel As String
        Dim adpt As New OdbcDataAdapter()
        Dim tbl As New DataTable()

        cmdSrc.Connection = conSrc
        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        strSql = "SELECT DISTINCT DocNumber, Parcel FROM rcpcl.txt"
        cmdSrc.CommandText = strSql
        drSrc = cmdSrc.ExecuteReader()

        While drSrc.Read
            strDocNumber = Trim(drSrc.Item("DocNumber") & "")
            If IsNumeric(strDocNumber) Then
                strDocNumber = Val(strDocNumber).ToString()
            End If
            ' The parcel is stored as read, untrimmed; only the document number is normalised.
            strParcel = drSrc.Item("Parcel") & ""
            lDocID = GetDocID(conDest, strDocNumber)
            UpdateStatus("Converting assessor numbers for doc " & strDocNumber, False)

            ' Val reads leading digits, so a blank parcel, 0, or a parcel starting with a letter
            ' such as A12 gives 0, and the row is skipped without a log entry.
            If Val(strParcel) <> 0 Then
                If lDocID > 0 Then
                    strSql = "INSERT INTO AssessorNumbers (DocID, AssessorNumber, FromReceipt) " & _
                         "VALUES (" & lDocID & ", '" & SqlSafe(strParcel) & "', " & 0 & ")"
                    cmdDest.CommandText = strSql
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("DocNumber " & strDocNumber & " no document found for parcel " & _
                        strParcel & ".")
                End If
            End If
        End While
        drSrc.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Walks every .000 index file under the source image folder and reads each as a delimited
    ''' table through the ODBC source. For each index row it moves the named TIF into a department
    ''' and date folder under the destination resource path and records it with Images.StoreImage.
    ''' mWarning is cleared on entry and set when no department is chosen, in which case nothing is
    ''' converted.
    ''' </summary>
    Public Sub ConvertImagesQuateVex(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand()
        Dim cmd As New SqlClient.SqlCommand()
        Dim dir As IO.DirectoryInfo
        Dim strSql As String
        Dim adpt As New OdbcDataAdapter()
        Dim tbl As New DataTable()
        Dim strBaseImageFolder As String
        Dim strDestImageFolder As String
        Dim strSrcImages As String
        Dim strDepartment As String
        Dim lDepartmentID As Integer
        Dim lDocID As Integer
        Dim strDefFile As String
        Dim strTxtFile As String
        Dim oFile As IO.FileInfo
        Dim dir2 As IO.DirectoryInfo
        Dim dCreated As Date
        Dim strCreated As String
        Dim strRelativePath As String
        Dim ofi As IO.FileInfo
        Dim oImage As Image
        Dim strFileName As String
        Dim lPageNumber As Integer
        Dim strLastDocNumber As String
        Dim strDocNumber As String
        Dim strPageNum As String
        Dim strBookFile As String
        Dim strFileNameOrig As String

        cmdSrc.Connection = conSrc
        cmd.Connection = conDest

        mWarning = False
        strSrcImages = txtSrcImages.Text
        ' The trailing backslash lets schema.ini and the copied index files be built by plain
        ' concatenation.
        If Not (strSrcImages.EndsWith("\")) Then
            strSrcImages &= "\"
        End If
        strSql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmd.CommandText = strSql
        ' Image folders hang off the destination's resource_path option plus \Images\.
        strBaseImageFolder = cmd.ExecuteScalar() & "\Images\"
        strDepartment = cboDepartments.Text & String.Empty
        If String.IsNullOrEmpty(strDepartment) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        End If
        lDepartmentID = GetDepartmentID(conDest, strDepartment)

        dir = New IO.DirectoryInfo(strSrcImages)
        For Each oFile In dir.GetFiles("*.000", IO.SearchOption.AllDirectories)
            strRelativePath = dir.FullName

            strTxtFile = oFile.Name
            ' The index name is cut after its first dot and given a txt extension, e.g. IDX.000
            ' becomes IDX.txt, so it can be queried as a text table.
            strTxtFile = Strings.Left(strTxtFile, strTxtFile.IndexOf(".") + 1) & "txt"
            ' The schema.ini section declares the copy as comma-delimited with no header row and
            ' names the 18 columns; only DocNumber, Created and FileName are read below.
            strDefFile = "[" & strTxtFile & "]" & vbCrLf
            strDefFile &= "Format=Delimited(,)" & vbCrLf
            strDefFile &= "TextDelimiter=""" & vbCrLf
            strDefFile &= "ColNameHeader=False" & vbCrLf
            strDefFile &= "Col1=Field1 Text" & vbCrLf
            strDefFile &= "Col2=Field2 Text" & vbCrLf
            strDefFile &= "Col3=DocNumber Text" & vbCrLf
            strDefFile &= "Col4=Field4 Text" & vbCrLf
            strDefFile &= "Col5=Book Text" & vbCrLf
            strDefFile &= "Col6=Field6 Text" & vbCrLf
            strDefFile &= "Col7=Page Text" & vbCrLf
            strDefFile &= "Col8=Field8 Text" & vbCrLf
            strDefFile &= "Col9=Field9 Text" & vbCrLf
            strDefFile &= "Col10=Field10 Text" & vbCrLf
            strDefFile &= "Col11=Field11 Text" & vbCrLf
            strDefFile &= "Col12=Field12 Text" & vbCrLf
            strDefFile &= "Col13=Field13 Text" & vbCrLf
            strDefFile &= "Col14=Field14 Text" & vbCrLf
            strDefFile &= "Col15=Field15 Text" & vbCrLf
            strDefFile &= "Col16=Field16 Text" & vbCrLf
            strDefFile &= "Col17=Created Text" & vbCrLf
            strDefFile &= "Col18=FileName Text" & vbCrLf & vbCrLf

            ' An existing copy is reused. schema.ini is rewritten for each index file so that its
            ' section matches the copy about to be queried.
            If Not (File.Exists(strSrcImages & "\" & strTxtFile)) Then
                oFile.CopyTo(strSrcImages & "\" & strTxtFile)
            End If
            File.WriteAllText(strSrcImages & "schema.ini", strDefFile)

            strSql = "SELECT * FROM " & strTxtFile
            cmdSrc.CommandText = strSql

            adpt.SelectCommand = cmdSrc
            ' The table holds this index file's rows alone.
            tbl.Clear()
            adpt.Fill(tbl)

            ' Rows sharing a document number take consecutive page numbers, and numbering restarts
            ' at 1 when the number changes. The pages of one document must therefore be adjacent
            ' in the index file.
            For Each row In tbl.Rows
                strFileName = row("FileName")
                strDocNumber = row("DocNumber")
                If strDocNumber <> strLastDocNumber Then
                    lPageNumber = 0
                End If

                lDocID = GetDocID(conDest, strDocNumber)
                lPageNumber += 1
                ' Page numbers are padded to four digits, e.g. the third page of document 123
                ' becomes 123-0003.tif.
                strPageNum = lPageNumber.ToString.PadLeft(4, "0")
                strFileNameOrig = strDocNumber & "-" & strPageNum & ".tif"

                dir2 = New IO.DirectoryInfo(strRelativePath)
                strCreated = row("Created") & String.Empty
                If Not String.IsNullOrEmpty(strCreated) Then
                    ' Created is read as yyyymmdd, e.g. 20150304 becomes 2015-03-04 before
                    ' DateValue parses it.
                    strCreated = Strings.Left(strCreated, 4) & "-" & strCreated.Substring(4, 2) & "-" & Strings.Right(strCreated, 2)
                Else
                    ' A row with no Created date takes 1/1/1900, as missing dates do elsewhere.
                    strCreated = "1900-01-01"
                End If
                dCreated = DateValue(strCreated)
                ' The escaped backslashes give a folder path such as Dept\2015\Mar\04, with the
                ' month abbreviation taken from the current culture. The same relative path is
                ' stored on the image record.
                strBookFile = strDepartment & "\" & Format(dCreated, "yyyy\\MMM\\dd")
                strDestImageFolder = strBaseImageFolder & strBookFile
                If Not (Directory.Exists(strDestImageFolder)) Then
                    Directory.CreateDirectory(strDestImageFolder)
                End If

                ' Only TIFs directly in the source root are searched. The first file matching the
                ' row's FileName is moved, renamed and recorded. A row with no matching file still
                ' uses up a page number.
                For Each ofi In dir2.GetFiles("*.TIF", IO.SearchOption.TopDirectoryOnly)
                    UpdateStatus("Converting images for document " & strDocNumber, False)
                    If ofi.Name = strFileName Then
                        ' A failed move or store is logged and the scan ends for that row; the
                        ' page number is not reused.
                        Try
                            File.Move(ofi.FullName, strDestImageFolder & "\" & strFileNameOrig)
                            oImage = New Image With {.DocID = lDocID, _
                                                     .RelativePath = strBookFile, _
                                                     .FileName = strFileNameOrig, _
                                                     .PageNumber = lPageNumber}
                            Images.StoreImage(oImage)
                        Catch ex As Exception
                            WriteLogEntry(strFileNameOrig & " exception occurred working with image: " & ex.Message)
                        End Try
                        Exit For
                    End If
                Next
                ' Tracks the previous row's document so the next row knows whether to restart page
                ' numbering.
                strLastDocNumber = strDocNumber
            Next
        Next
    End Sub
End Class
