Imports System.Data.Odbc
Imports System.Data.SqlClient
Partial Public Class frmMain
    Inherits Form

#Region "Converstion Sub Routines"


    ''' <summary>
    ''' Cities are loaded before subdivisions because each subdivision finds its city by name in the
    ''' destination.
    ''' </summary>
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


        ' The city inserts below name CityCode, so the column must exist first; the existence
        ' check lets a rerun skip the ALTER.
        sSQL = "IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Cities' AND COLUMN_NAME = 'CityCode') ALTER TABLE Cities ADD CityCode varchar(10)"
        cmdDest.CommandText = sSQL
        cmdDest.ExecuteNonQuery()

        sSQL = "SELECT * FROM CCAXREP.txt"
        cmdSource.CommandText = sSQL
        rsData = cmdSource.ExecuteReader
        Do While rsData.Read
            ' Appending an empty string turns a DBNull field into "", so blank names are skipped
            ' by the check below.
            sCityName = rsData("Municipality Description") & String.Empty
            sCitycode = rsData("Municipality Code") & String.Empty
            If Not String.IsNullOrEmpty(sCityName) Then
                sSQL = "INSERT INTO Cities ([CityName], [CityCode]) VALUES (@CityName, @CityCode)"
                cmdDest.CommandText = sSQL
                ' The command is reused for every row, so earlier parameters are cleared before
                ' adding new ones.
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
            sSubCode = rsData("SubdivisionCode").ToString & ""

            sSubDescription = rsData("SubdivisionDescription") & ""
            ' Descriptions are cut to 70 characters, and the shortened text is what gets logged.
            If sSubDescription.Length > 70 Then
                sSubDescription = sSubDescription.Substring(0, 70) & ""
                WriteLogEntry("Truncating subdivision " & sSubDescription)
            End If
            cityID = GetCityID(conDest, sCityName)

            ' An empty code is stored as "UNKNOWN" rather than blank.
            If sSubCode = "" Then sSubCode = "UNKNOWN"

            'Subdivisions
            UpdateStatus("Converting Subdivisions " & sSubDescription, False)

            sSQL = "INSERT INTO Subdivisions ([CityID], [SubCode], [SubdivisionName]) VALUES (@CityID, @SubCode, @SubdivisionName)"
            cmdDest.CommandText = sSQL
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@CityID", cityID)
            cmdDest.Parameters.AddWithValue("@SubCode", sSubCode)
            cmdDest.Parameters.AddWithValue("@SubdivisionName", sSubDescription)
            Try
                cmdDest.ExecuteNonQuery()
            Catch ex As Exception

            End Try

        Loop
        rsData.Close()

        cmdDest.Dispose()
        cmdSource.Dispose()
    End Sub

#End Region


End Class
