' Reads instrument name rows from an OleDb source and matches each row to a document in the SQL
' Server destination, scoped to the department chosen in the form's combo box.
' ConvertInstrumentNames first checks that a department is selected and sets mWarning when none
' is. It then resolves the department ID once with GetDepartmentID. For each source row it
' resolves the document ID with GetDocID using that ID. The source connection must already be
' open, since ExecuteReader does not open it.
Imports System.Data.SqlClient
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Instruments"
    Public Sub ConvertInstrumentNames(conSrc As Data.OleDb.OleDbConnection, conDest As Data.SqlClient.SqlConnection)

        Dim CmdFrom As New Data.OleDb.OleDbCommand
        Dim CmdTo As New Data.SqlClient.SqlCommand
        Dim daFrom As New Data.OleDb.OleDbDataAdapter
        Dim drFrom As Data.OleDb.OleDbDataReader
        Dim dtImport As New DataTable
        Dim lngDeptID As Integer
        Dim lstFrom As New List(Of Domain.Party)
        Dim lstTo As New List(Of Domain.Party)

        Dim SQL As String
        Dim Department As String
        Dim CustomerId As Integer

        CmdFrom.Connection = conSrc
        CmdTo.Connection = conDest

        'Make sure that the user selected a department.
        'If he hasn't, ask him to select one, and exit the sub.
        mWarning = False
        ' mWarning is cleared beforehand so that a caller sees True only when this run found no
        ' department, in which case nothing is read.
        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
        Else

            'Select the appropriate department ID.
            Department = cboDepartments.Text
            ' The department ID is looked up once and reused in every row's GetDocID call, so all
            ' document matches stay within this one department.
            lngDeptID = GetDepartmentID(conDest, Department)

            'Select all records from the appropriate table.
            SQL = "SELECT * FROM none_INST_Names"
            CmdFrom.CommandText = SQL
            ' The open reader keeps the source connection busy until it is closed after the loop.
            drFrom = CmdFrom.ExecuteReader

            'Loop through all records.
            Do While drFrom.Read
                Dim DocumentID As Integer
                Dim DocumentNumber As String
                Dim contactID1 As Integer
                Dim contactID2 As Integer
                Dim contactID3 As Integer
                Dim Name1 As String
                Dim Name11 As String
                Dim Name12 As String
                Dim Name13 As String
                Dim Name2 As String
                Dim Name21 As String
                Dim Name22 As String
                Dim Type1 As String
                Dim Type2 As String
                Dim Name23 As String
                Dim Name3 As String
                Dim Name31 As String
                Dim Name32 As String
                Dim Name33 As String
                Dim Type3 As String


                'Retrieve basic client information.
                DocumentNumber = Trim(drFrom("FeeNum"))
                DocumentID = GetDocID(conDest, DocumentNumber, lngDeptID)
                ' The IDs and names are reset on each pass because VB locals declared inside a
                ' loop keep their values between iterations.
                contactID2 = 0
                contactID1 = 0
                contactID3 = 0

                Name1 = String.Empty
                Name11 = String.Empty
                Name12 = String.Empty
                Name13 = String.Empty
                Name2 = String.Empty
                Name21 = String.Empty
                Name22 = String.Empty
                Type1 = String.Empty
                Type2 = String.Empty
                Name23 = String.Empty
                Name3 = String.Empty
                Name31 = String.Empty
                Name32 = String.Empty
                Name33 = String.Empty
                Type3 = String.Empty
                Dim TypeNum As Integer
                ' Appending an empty string turns a null NameType1 into an empty string, which Val
                ' gives as 0; a nonnumeric type also gives 0.
                If Not IsDBNull(drFrom("Name1")) Then
                    Name1 = Trim(drFrom("Name1"))
                    TypeNum = CInt(Val(drFrom("NameType1") & ""))
                End If



            Loop
            ' The reader is closed before the commands are disposed, which frees the source
            ' connection for later commands.
            drFrom.Close()
            CmdFrom.Dispose()
            CmdTo.Dispose()
        End If

    End Sub

#End Region


End Class
