' Copies or moves page image files from a source folder tree into a department and date folder
' structure under the destination images root, and registers each placed file through
' ConversionStorage. The destination database supplies the images root from its Options table, and
' the department combo box supplies the department ID. The source database yields one row per
' image page. Each row is resolved to a destination document ID and record date, its TIF file is
' located, then copied or moved according to the radio buttons, and finally stored as an Image
' record. Progress and problems go to the status area and the log, and mWarning tells the caller
' whether the run was refused.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private mProcessDate As Date

    Friend WithEvents chkSearch As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' radCopy and radCopySkip choose how each image is placed: copy with overwrite, or copy that
    ''' keeps an existing target. When neither is checked, the file is moved out of the source tree.
    ''' </summary>
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton

    ''' <summary>
    ''' Both connections must already be open. The two commands built here are disposed at the end,
    ''' while the connections stay with the caller.
    ''' </summary>
    Public Sub ConvertImagesRalvonix(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim DbCommandSrc As New OleDbCommand
        Dim DbCommandDest As New SqlCommand
        Dim DbDataAdapterSrc As New OleDbDataAdapter
        Dim DbDataReaderSrc As OleDbDataReader
        Dim tblSrc As New DataTable

        DbCommandSrc.Connection = conSrc
        DbCommandDest.Connection = conDest
        ' mWarning is cleared on entry, and in this method it is set only when no department is
        ' chosen, so the caller can test it after the call.
        mWarning = False

        Dim departmentID As Integer
        Dim sqlQuery As String
        Dim Docnum As String
        Dim documentID As Integer
        Dim ImageFile As String
        Dim DocFolder As String
        Dim NewPath As String
        Dim revisionFolder As String
        Dim sourceFolderPath As String
        Dim FullFileFolder As String
        Dim departmentFolder As String
        Dim destFolder As String
        Dim imageRoot As String
        Dim recordDate As Date
        Dim MoveLoc As String
        Dim locationFolder As String
        Dim departmentName As String
        Dim revID As String
        Dim filePath As String
        Dim pageNumber As Integer
        Dim srcImages As String
        Dim pageNo As String
        Dim destFileName As String

        sqlQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        DbCommandDest.CommandText = sqlQuery
        ' For a resource_path of D:\Res the root becomes D:\Res\Images\, and every destination
        ' folder is built beneath it.
        imageRoot = DbCommandDest.ExecuteScalar & "\Images\"
        departmentName = cboDepartments.Text & String.Empty

        ' Without a department there is no ID to match documents against, so nothing is read from
        ' the source.
        If String.IsNullOrEmpty(departmentName) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        Else
            departmentID = GetDepartmentID(conDest, departmentName)
        End If

        ' The join keeps only images belonging to each document's active revision. The ordering
        ' groups a document's rows by file name and then page.
        sqlQuery = "SELECT FD_BEE5029A, DocGUID, ActRevision, StorageRevLocationSubID,StorageRev, " & _
                   "SourceFileName, PageNo, dbo.FD_Images.CreatedOn " & _
                   "FROM dbo.FD_Documents " & _
                   "INNER JOIN dbo.FD_Images ON dbo.FD_Documents.GUID = dbo.FD_Images.DocGUID AND " & _
                   "dbo.FD_Documents.ActRevision = dbo.FD_Images.RevNo " & _
                   "ORDER BY FD_BEE5029A, SourceFileName, PageNo"

        DbCommandSrc.CommandText = sqlQuery

        DbDataReaderSrc = DbCommandSrc.ExecuteReader

        Do While DbDataReaderSrc.Read()

            srcImages = txtSrcImages.Text
            ' The folder parts below are appended directly, so the root must end in a backslash.
            If Not srcImages.EndsWith("\") Then
                srcImages = srcImages & "\"
            End If

            ' Resetting per row keeps a value from the previous row from leaking into a row whose
            ' column is null.
            locationFolder = String.Empty
            DocFolder = String.Empty
            revisionFolder = String.Empty
            ImageFile = String.Empty
            pageNo = String.Empty
            pageNumber = 0

            ' A PageNo of 5 gives pageNumber 5 and the text 0005. Values longer than four digits
            ' are left unpadded.
            If Not IsDBNull(DbDataReaderSrc.Item("PageNo")) Then
                pageNo = DbDataReaderSrc.Item("PageNo").ToString
                pageNumber = Val(pageNo)
                pageNo = pageNo.PadLeft(4, "0")
            End If

            Docnum = String.Empty
            If Not IsDBNull(DbDataReaderSrc.Item("FD_BEE5029A")) Then
                Docnum = Trim(DbDataReaderSrc.Item("FD_BEE5029A"))
            End If

            If Not IsDBNull(DbDataReaderSrc.Item("SourceFileName")) Then
                ImageFile = Trim(DbDataReaderSrc.Item("SourceFileName"))
            End If

            ' A location sub ID of 12 and a storage revision of 3 become 00000012 and
            ' 00000003.REV.
            locationFolder = DbDataReaderSrc.Item("StorageRevLocationSubID").ToString
            locationFolder = locationFolder.PadLeft(8, "0")
            DocFolder = Trim(DbDataReaderSrc.Item("DocGUID")) & ".FDD"
            revisionFolder = DbDataReaderSrc.Item("StorageRev").ToString
            revisionFolder = revisionFolder.PadLeft(8, "0") & ".REV"

            ' A row without a document number keeps documentID at 0, so it also falls to the
            ' no-document log entry further down.
            If Not String.IsNullOrEmpty(Docnum) Then
                documentID = GetDocID(conDest, Docnum, departmentID)
            Else
                documentID = 0
                departmentFolder = departmentName & "\Exceptions"
                WriteLogEntry("No Document number accompanying SourceFileName " & DbDataReaderSrc.Item("SourceFileName") & " PageNo " & DbDataReaderSrc.Item("PageNo"))
            End If

            ' The result has the form root\00000012\<DocGUID>.FDD\00000003.REV\Files\.
            sourceFolderPath = srcImages & locationFolder & "\" & DocFolder & "\" & revisionFolder & "\Files\"

            If documentID > 0 Then
                recordDate = GetRecordDate(conDest, documentID)
                ' In the format string each doubled backslash is an escaped literal backslash. A
                ' department Finance with record date 7 March gives Finance\<year>\Mar\07, with
                ' the month name abbreviated by the current culture.
                departmentFolder = departmentName & "\" & Format(recordDate, "yyyy\\MMM\\dd")
                destFolder = imageRoot & departmentFolder
                Dim sourceFolder As New DirectoryInfo(sourceFolderPath)
                UpdateStatus("Converting images for doc " & Docnum, False)
                If sourceFolder.Exists Then

                    ' Every TIF in the revision folder is scanned, but only the file named by
                    ' SourceFileName is handled. The Exit For further down stops after it, so each
                    ' row places at most one file.
                    For Each sourceFile In sourceFolder.GetFiles("*.TIF")
                        ' The destination folder is created only when the source folder holds at
                        ' least one TIF.
                        If Not Directory.Exists(destFolder) Then
                            Directory.CreateDirectory(destFolder)
                        End If
                        ' Document A123, page 5 becomes A123-0005.tif, so pages of one document
                        ' sort together in the date folder.
                        destFileName = Docnum & "-" & pageNo & ".tif"
                        If sourceFile.Name = ImageFile Then
                            If System.IO.File.Exists(sourceFile.FullName) Then
                                If radCopy.Checked Then
                                    If System.IO.File.Exists(destFolder + "\" & destFileName) Then
                                        Try
                                            'overwrites file if it already exists
                                            System.IO.File.Copy(sourceFile.FullName, destFolder + "\" & destFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & destFileName & " failed: " & ex.Message)
                                            Exit For
                                        End Try
                                    Else
                                        System.IO.File.Copy(sourceFile.FullName, destFolder + "\" & destFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        'keeps any file with the same name in the folder and doesn't copy it over
                                        System.IO.File.Copy(sourceFile.FullName, destFolder + "\" & destFileName)
                                    Catch ex As Exception
                                        ' Every copy exception ends up here with this message, and
                                        ' registration below still runs.
                                        WriteLogEntry(destFileName & " image file already exists")
                                    End Try
                                Else
                                    Try
                                        'moves the file into the destination folder
                                        System.IO.File.Move(sourceFile.FullName, destFolder + "\" & destFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(destFileName & " image file could not be moved: " & ex.Message)
                                        ' When the move failed but a file with the target name is
                                        ' already present, the loop continues so that file gets
                                        ' registered.
                                        If Not System.IO.File.Exists(destFolder + "\" & destFileName) Then Exit For
                                    End Try
                                End If
                            Else
                                ' The registration below still runs for this row.
                                WriteLogEntry(Docnum & "> File not found: " & sourceFile.FullName)
                            End If

                            ' A failed overwrite, or a failed move that left no target, registers
                            ' nothing; an existing target that copy-skip or the move kept is
                            ' registered. RelativePath excludes the images root.
                            Try
                                Dim img = New ConversionStorage.Domain.Image()
                                img.DocID = documentID
                                ' Storing only the department and date part keeps the record valid
                                ' if the images root changes.
                                img.RelativePath = departmentFolder
                                img.FileName = destFileName
                                img.PageNumber = pageNumber

                                ConversionStorage.DataController.Images.StoreImage(img)
                            Catch e As Exception
                                WriteLogEntry(destFileName & " exception occurred working with image: " & e.Message)
                            End Try
                            ' Leaving here skips the remaining TIFs once the matching file has
                            ' been handled, whether or not registration succeeded.
                            Exit For

                        End If
                    Next

                End If
            Else
                ' A failed registration is logged without stopping the loop, so later rows are
                ' still converted.
                WriteLogEntry(Docnum & " no document found for image file " & DbDataReaderSrc.Item("SourceFileName") & " PageNo " & DbDataReaderSrc.Item("PageNo"))
            End If
        Loop
        ' The reader is closed only after the loop, because the destination lookups inside it use
        ' a separate connection.
        DbDataReaderSrc.Close()

        If chkSearch.Checked Then
            MoveLoc = 1
        Else
            MoveLoc = 0
        End If

        DbCommandSrc.Dispose()
        DbCommandDest.Dispose()
    End Sub

End Class
