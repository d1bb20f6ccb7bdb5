Imports System.Data.SqlClient
Imports ConversionStorage.Domain

' The Store calls: each inserts its record, or each record of its list, into the destination
' database that Database.ConnectionString names.
Namespace DataController

    ''' <summary>
    ''' Holds the destination connection string and the one insert routine that every Store call in
    ''' this namespace goes through.
    ''' </summary>
    Public Class Database

        ''' <summary>
        ''' The destination that every Store call writes to; the run sets it before a conversion.
        ''' </summary>
        Public Shared Property ConnectionString As String

        ''' <summary>
        ''' Inserts one row with every property of the record as a parameter, in the column of the
        ''' same name or of the name that follows it in renames.
        ''' </summary>
        Friend Shared Sub Insert(ByVal table As String, ByVal record As Object, ByVal ParamArray renames() As String)
            ' Columns and parameters are built in the same property loop, so the column list and
            ' the VALUES list line up in the same order.
            Dim columns As New List(Of String)
            Dim cmd As New SqlCommand
            For Each prop In record.GetType().GetProperties()
                ' Renamed matches a name only at an even position in renames, so renames is read
                ' as (property, column) pairs: in StoreDocument, DocNum at index 0 becomes
                ' DocNumber, while a name found only at an odd index is kept as it is.
                Dim column As String = Renamed(prop.Name, renames)
                columns.Add(column)
                ' Nothing, such as an unset String or a Date? without a value, is sent as DBNull
                ' and lands as NULL; value types such as an Integer of 0 are sent as 0.
                cmd.Parameters.AddWithValue("@" & column, If(prop.GetValue(record, Nothing), DBNull.Value))
            Next
            ' For an Instrument this gives INSERT INTO [Instruments] ([Name], [Code],
            ' [BookTypeID], [Party1], [Party2]) VALUES (@Name, @Code, @BookTypeID, @Party1,
            ' @Party2), in the order GetProperties returns, so the table needs a column for every
            ' property.
            cmd.CommandText = "INSERT INTO [" & table & "] ([" & String.Join("], [", columns) & "]) VALUES (@" & String.Join(", @", columns) & ")"
            ' Each insert opens and closes its own connection, so ConnectionString must be set
            ' first and no transaction joins one insert to the next.
            Using con As New SqlConnection(ConnectionString)
                con.Open()
                cmd.Connection = con
                cmd.ExecuteNonQuery()
            End Using
            cmd.Dispose()
        End Sub

    End Class

    Public Class Documents
        Public Shared Sub StoreDocument(ByVal document As Document)
            ' Five properties go to columns with other names; the rest use their own names.
            Database.Insert("Documents", document, "DocNum", "DocNumber", "RecDateTime", "RecordDateTime", "DeptID", "DepartmentID",
                            "DateCreated", "CreateDateTime", "DateModified", "LastModDateTime")
        End Sub
    End Class

    Public Class EventLogProvider
        ''' <summary>
        ''' Items are inserted one at a time; an exception stops the loop and leaves earlier items
        ''' stored. An empty list inserts nothing.
        ''' </summary>
        Public Shared Sub StoreEventLogs(ByVal eventLogs As List(Of EventLog))
            For Each item In eventLogs
                Database.Insert("EventLog", item)
            Next
        End Sub
    End Class

    Public Class Instruments
        Public Shared Sub StoreInstrument(ByVal instrument As Instrument)
            Database.Insert("Instruments", instrument)
        End Sub
    End Class

    Public Class DocumentInstruments
        Public Shared Sub StoreDocumentInstrument(ByVal documentInstrument As DocumentInstrument)
            ' DocumentId is written to the DocID column and InstrumentId to InstrumentID.
            Database.Insert("DocInstruments", documentInstrument, "DocumentId", "DocID", "InstrumentId", "InstrumentID")
        End Sub
    End Class

    Public Class Receipt
        ''' <summary>
        ''' The class shares its name with the domain type, so the parameter names it as
        ''' Domain.Receipt; the same holds for ReceiptItem, Transaction, MarriageLicense and
        ''' MarriageParty below.
        ''' </summary>
        Public Shared Sub StoreReceipt(ByVal receipt As Domain.Receipt)
            Database.Insert("Receipts", receipt)
        End Sub
    End Class

    Public Class ReceiptItem
        Public Shared Sub StoreReceiptItems(ByVal receiptItems As List(Of Domain.ReceiptItem))
            For Each item In receiptItems
                Database.Insert("ReceiptItems", item)
            Next
        End Sub
    End Class

    Public Class Transaction
        Public Shared Sub StoreTransactions(ByVal transactions As List(Of Domain.Transaction))
            For Each item In transactions
                Database.Insert("Transactions", item)
            Next
        End Sub
    End Class

    Public Class Parties
        Public Shared Sub StoreParty(ByVal party As Party)
            Database.Insert("Parties", party)
        End Sub

        ''' <summary>
        ''' Each party goes through StoreParty, so both calls write the same way.
        ''' </summary>
        Public Shared Sub StoreParties(ByVal parties As List(Of Party))
            For Each item In parties
                StoreParty(item)
            Next
        End Sub
    End Class

    Public Class Legals
        Public Shared Sub StoreLegal(ByVal legal As Legal)
            Database.Insert("Legals", legal)
        End Sub

        Public Shared Sub StoreLegals(ByVal legals As List(Of Legal))
            For Each item In legals
                StoreLegal(item)
            Next
        End Sub
    End Class

    Public Class Images
        Public Shared Sub StoreImage(ByVal image As Image)
            Database.Insert("Images", image)
        End Sub
    End Class

    Public Class MarriageLicense
        Public Shared Sub StoreLicenses(ByVal licenses As List(Of Domain.MarriageLicense))
            For Each item In licenses
                ' The domain property RecordeByTitle is stored in the RecordedByTitle column.
                Database.Insert("MarriageLicenses", item, "RecordeByTitle", "RecordedByTitle")
            Next
        End Sub
    End Class

    Public Class MarriageParty
        Public Shared Sub StoreMarriageParties(ByVal parties As List(Of Domain.MarriageParty))
            For Each item In parties
                ' The domain property MarrigeCount is stored in the MarriageCount column.
                Database.Insert("MarriageParties", item, "MarrigeCount", "MarriageCount")
            Next
        End Sub
    End Class

End Namespace
