' Copies municipality and subdivision rows from text-file tables read over ODBC into SQL Server
' tables, and runs whichever conversion sub is chosen in the list. btnConvert_Click finds that sub
' by reflection, opens the log and both connections, then invokes it. During a run the conversion
' reports through UpdateStatus and WriteLogEntry, which share mLogWriter; it is open only while
' btnConvert_Click runs. Cities are inserted before the subdivision pass, which calls GetCityID
' with each subdivision's municipality description.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Partial Public Class frmMain
    Inherits Form

#Region "Converstion Sub Routines"


    Public Sub ConvertCitiesAndSubs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim sSQL As String
        Dim cmdSource As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim adpSource As New OdbcDataAdapter
        Dim rsData As OdbcDataReader
        Dim dt As New DataTable
        Dim coll As New Collection
        Dim cityID As Integer
        Dim sCityName As String
        Dim sCitycode As String
        Dim sSubDescription As String
        Dim sSubCode As String

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest

        cityID = 0


        ' The column is added only when it is absent, so a second run does not fail here. It must
        ' exist before the inserts below, which name it.
        sSQL = "IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Cities' AND COLUMN_NAME = 'CityCode') ALTER TABLE Cities ADD CityCode varchar(10)"
        cmdDest.CommandText = sSQL
        cmdDest.ExecuteNonQuery()

        sSQL = "SELECT * FROM CCAXREP.txt"
        cmdSource.CommandText = sSQL
        rsData = cmdSource.ExecuteReader
        Do While rsData.Read
            ' Concatenating with an empty string turns a DBNull field into "". Rows whose
            ' description ends up empty are skipped.
            sCityName = rsData("Municipality Description") & String.Empty
            sCitycode = rsData("Municipality Code") & String.Empty
            If Not String.IsNullOrEmpty(sCityName) Then
                sSQL = "INSERT INTO Cities ([CityName], [CityCode]) VALUES (@CityName, @CityCode)"
                cmdDest.CommandText = sSQL
                ' The one destination command is reused for every row, so its parameters are
                ' cleared before each row's values are added.
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@CityName", sCityName)
                cmdDest.Parameters.AddWithValue("@CityCode", sCitycode)
                cmdDest.ExecuteNonQuery()
            End If
        Loop
        rsData.Close()

        sSQL = "SELECT * FROM CCAYREP.txt"
        cmdSource.CommandText = sSQL
        rsData = cmdSource.ExecuteReader
        Do While rsData.Read
            sCityName = rsData("MunicipalityDescription") & ""
            ' ToString gives "" for a DBNull code, which is then stored as "UNKNOWN".
            sSubCode = rsData("SubdivisionCode").ToString

            sSubDescription = rsData("SubdivisionDescription") & ""
            ' Descriptions are cut to their first 70 characters. For example, an 85-character
            ' description is stored as its first 70, and the log records the shortened text.
            If sSubDescription.Length > 70 Then
                sSubDescription = sSubDescription.Substring(0, 70)
                WriteLogEntry("Truncating subdivision " & sSubDescription)
            End If
            cityID = GetCityID(conDest, sCityName)

            If sSubCode = "" Then sSubCode = "UNKNOWN"

            'Subdivisions
            UpdateStatus("Converting Subdivisions " & sSubDescription, False)

            sSQL = "INSERT INTO Subdivisions ([CityID], [SubCode], [SubdivisionName]) VALUES (@CityID, @SubCode, @SubdivisionName)"
            cmdDest.CommandText = sSQL
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@CityID", cityID)
            cmdDest.Parameters.AddWithValue("@SubCode", sSubCode)
            cmdDest.Parameters.AddWithValue("@SubdivisionName", sSubDescription)
            ' A failed insert is logged and the loop moves on to the next row, so one bad
            ' subdivision does not end the pass.
            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogEntry("Subdivision " & sSubDescription & "> " & ex.Message)
            End Try

        Loop
        rsData.Close()

        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

#End Region

#Region "Run"

    ''' <summary>
    ''' The run log beside the program; every run appends to it.
    ''' </summary>
    Private ReadOnly mLogFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MidaTra.log")

    ''' <summary>
    ''' Runs the conversion chosen in the list. Its sub's parameters decide the connections: an
    ''' OleDb source is the Access database named in txtSrcDatabase (a connection string is used as
    ''' it is), any other source is ODBC; the destination is SQL Server, reached through OleDb where
    ''' the sub takes an OleDbConnection. The status label tells whether the run finished, stopped
    ''' or failed, and a failure leaves the program open.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvert.Click
        ' The list text must match a public method of this form. If it does not, GetMethod returns
        ' Nothing and the next line throws, before the log is opened.
        Dim sConversion As String = lstConversions.Text
        Dim conSrc As Common.DbConnection = Nothing
        Dim conDest As Common.DbConnection = Nothing
        Try
            Dim method As Reflection.MethodInfo = Me.GetType().GetMethod(sConversion)
            Dim params() As Reflection.ParameterInfo = method.GetParameters()
            ' The log is opened in append mode before any connection, so connection failures can
            ' still be logged.
            mLogWriter = New IO.StreamWriter(mLogFile, True)
            ' The second parameter's type picks the destination provider. ConvertCitiesAndSubs
            ' takes a SqlConnection, so it gets a plain SqlConnection.
            If params(1).ParameterType Is GetType(OleDb.OleDbConnection) Then
                conDest = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & txtDestDatabase.Text)
            Else
                conDest = New SqlConnection(txtDestDatabase.Text)
            End If
            conDest.Open()
            ConversionStorage.DataController.Database.ConnectionString = txtDestDatabase.Text
            If params(0).ParameterType Is GetType(OleDb.OleDbConnection) Then
                ' Text containing "=" is used as a full connection string. Otherwise it is treated
                ' as a path to an Access file.
                If txtSrcDatabase.Text.Contains("=") Then
                    conSrc = New OleDb.OleDbConnection(txtSrcDatabase.Text)
                Else
                    conSrc = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & txtSrcDatabase.Text)
                End If
            Else
                conSrc = New OdbcConnection(txtSrcDatabase.Text)
            End If
            conSrc.Open()
            ' mWarning is reset before each run so a flag left by an earlier run does not mark
            ' this one as stopped.
            mWarning = False
            UpdateStatus("Running " & sConversion, True)
            method.Invoke(Me, New Object() {conSrc, conDest})
            If mWarning Then
                UpdateStatus(sConversion & " stopped.", True)
            Else
                UpdateStatus(sConversion & " finished.", True)
            End If
        Catch ex As Exception
            ' Invoke wraps exceptions thrown inside the conversion in a TargetInvocationException.
            ' Unwrapping it shows the conversion's own message.
            If TypeOf ex Is Reflection.TargetInvocationException Then ex = ex.InnerException
            ' The failure is logged only if the writer was opened. A failure before that, such as
            ' an unknown method name, appears only in the label.
            UpdateStatus(sConversion & " failed: " & ex.Message, mLogWriter IsNot Nothing)
        Finally
            ' Both connections and the log are closed whether the run succeeded or failed.
            ' Clearing mLogWriter keeps the next run's failure path from writing to a closed
            ' stream.
            If conSrc IsNot Nothing Then conSrc.Close()
            If conDest IsNot Nothing Then conDest.Close()
            If mLogWriter IsNot Nothing Then mLogWriter.Close()
            mLogWriter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to the run log.
    ''' </summary>
    Private Sub WriteLogEntry(ByVal sMessage As String)
        ' This needs mLogWriter to be open, which is only the case between its creation and the
        ' Finally block in btnConvert_Click.
        mLogWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sMessage)
    End Sub

    ''' <summary>
    ''' Shows the message in the status label and lets the form repaint; bLog also writes it to
    ''' the run log.
    ''' </summary>
    Private Sub UpdateStatus(ByVal sMessage As String, ByVal bLog As Boolean)
        lblStatus.Text = sMessage
        ' The conversions run on the UI thread, so DoEvents lets the label repaint during their
        ' long loops.
        Application.DoEvents()
        If bLog Then WriteLogEntry(sMessage)
    End Sub

    ''' <summary>
    ''' Fills the department list with the departments of the destination in txtDestDatabase.
    ''' </summary>
    Private Sub LoadDepartments()
        ' This uses its own connection built from the destination text, separate from any run.
        Dim conDest As New SqlConnection(txtDestDatabase.Text)
        Dim cmd As New SqlCommand("SELECT DepartmentName FROM Departments ORDER BY DepartmentName", conDest)
        conDest.Open()
        Dim rdr As SqlDataReader = cmd.ExecuteReader()
        cboDepartments.Items.Clear()
        Do While rdr.Read
            cboDepartments.Items.Add(rdr("DepartmentName"))
        Loop
        rdr.Close()
        conDest.Close()
    End Sub

#End Region

End Class
