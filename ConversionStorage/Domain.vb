' The records that the conversions store, one class per destination table; each property is a
' column of the same name unless its Store call names another.
Namespace Domain

    ''' <summary>
    ''' Every public property becomes a column in the insert, so adding one here adds a column the
    ''' Documents table must have; StoreDocument sends DocNum, RecDateTime, DeptID, DateCreated and
    ''' DateModified to differently named columns.
    ''' </summary>
    Public Class Document
        Public Property DocNum As String
        ''' <summary>
        ''' Dates are nullable so that a missing or unparsed date reaches the database as NULL
        ''' rather than a default date.
        ''' </summary>
        Public Property DocDate As Date?
        Public Property RecDateTime As Date?
        ''' <summary>
        ''' The conversion sets this once per run from the chosen department, so every converted
        ''' document shares it.
        ''' </summary>
        Public Property DeptID As Integer
        Public Property Consideration As Decimal
        Public Property Notes As String
        Public Property CreatorID As Integer
        Public Property DateCreated As Date?
        Public Property DateModified As Date?
        Public Property DateReturned As Date?
        Public Property DateValidated As Date?
        Public Property Pages As Integer
        Public Property CustID As Integer
        Public Property UCCDesc As String
        Public Property ReturnTo As String
        Public Property ReturnAddress1 As String
        Public Property ReturnAddress2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property FileNumber As String
        Public Property OldDocNumber As String
        Public Property Paid As Decimal
        Public Property eVendorID As Integer
        Public Property ReceivedFrom As String
        Public Property TitleNumber As String
        Public Property ReleasedBy As String
        ''' <summary>
        ''' Stays 0 when the conversion found no fees and created no receipt.
        ''' </summary>
        Public Property ReceiptID As Integer
    End Class

    ''' <summary>
    ''' In the documents conversion ItemID holds the identity read back from Documents, and ItemType
    ''' is 2 for both the Converted and Created entries.
    ''' </summary>
    Public Class EventLog
        Public Property Title As String
        Public Property Details As String
        Public Property ItemType As Integer
        Public Property EventDateTime As Date?
        Public Property UserID As Integer
        Public Property ItemID As Integer
        Public Property WorkStation As String
    End Class

    ''' <summary>
    ''' Added only when no instrument with the source code exists; the conversion then uses that
    ''' code for both Name and Code.
    ''' </summary>
    Public Class Instrument
        Public Property Name As String
        Public Property Code As String
        Public Property BookTypeID As Integer
        Public Property Party1 As String
        Public Property Party2 As String
    End Class

    ''' <summary>
    ''' Links a document to its instrument through the IDs read back after each insert; Book and
    ''' Page stay text as read from the source.
    ''' </summary>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
    End Class

    ''' <summary>
    ''' ReceiptNumber is built as CO plus the next count padded to six digits, so 41 existing
    ''' receipts give CO000042; Amount is the summed fees.
    ''' </summary>
    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date?
        Public Property Memo As String
        Public Property CustomerID As Integer
        Public Property CustomerName As String
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' ChargeTotal equals the receipt Amount, since the conversion writes one item per receipt.
    ''' </summary>
    Public Class ReceiptItem
        Public Property ReceiptID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property ChargeTotal As Decimal
    End Class

    ''' <summary>
    ''' The conversion writes two of these per receipt item: a Charge with the negated total and a
    ''' Cash payment with the total, netting to zero.
    ''' </summary>
    Public Class Transaction
        Public Property ReceiptID As Integer
        Public Property ReceiptItemID As Integer
        Public Property DocID As Integer
        Public Property AccountID As Integer
        Public Property Amount As Decimal
        Public Property PaymentType As String
    End Class

    ''' <summary>
    ''' No Store call renames these, so each property must match a Parties column by name.
    ''' </summary>
    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' Stored through StoreLegal with no renames; every property, including the text fields Lot,
    ''' Block and the Custom ones, goes to a same-named column.
    ''' </summary>
    Public Class Legal
        Public Property DocID As Integer
        Public Property CityID As Integer
        Public Property SubdivisionID As Integer
        Public Property Lot As String
        Public Property Block As String
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property Legal As String
        Public Property Notes As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Custom3 As String
        Public Property LegalSort As Integer
        Public Property SurveyName As String
        Public Property AbstractNumber As Integer
        Public Property Page As Integer
        Public Property LegalCompare As Integer
    End Class

    ''' <summary>
    ''' Stored with no renames, one row per StoreImage call.
    ''' </summary>
    Public Class Image
        Public Property DocID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class

    ''' <summary>
    ''' RecordeByTitle is written to the RecordedByTitle column; every other property keeps its
    ''' name.
    ''' </summary>
    Public Class MarriageLicense
        Public Property DocID As Integer
        Public Property ReceiptID As Integer
        Public Property LicenseNumber As String
        Public Property IssuedBy As Integer
        Public Property ApplicationDate As Date?
        Public Property IssuedByCounty As String
        Public Property CeremonyCounty As String
        Public Property CeremonyType As String
        Public Property RecordedDocID As Integer
        ''' <summary>
        ''' Being a value type, it is never sent as NULL; False is stored when unset.
        ''' </summary>
        Public Property AreApplicantsRelated As Boolean
        Public Property HowRelated As String
        Public Property IssuedByTitle As String
        Public Property MarriageLocation As String
        Public Property CeremonyCity As String
        Public Property CeremonyState As String
        Public Property RecordeByTitle As String
        Public Property MarriageDate As Date?
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        Public Property ResidenceState As Integer
        Public Property ResidenceZip As String
        Public Property RecordedDate As Date?
    End Class

    Public Class MarriageParty
        Public Property LicenseID As Integer
        Public Property Type As Integer
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        ''' <summary>
        ''' StoreMarriageParties writes MarrigeCount to the MarriageCount column.
        ''' </summary>
        Public Property MarrigeCount As Integer
        Public Property CourtType As String
        Public Property ResidenceCounty As String
        Public Property BirthPlace As String
        Public Property RaceID As Integer
        ''' <summary>
        ''' Nullable, so an unset DateEnded is stored as NULL.
        ''' </summary>
        Public Property DateEnded As Date?
        Public Property EndReasonID As Integer
        Public Property MaidenName As String
        Public Property MaritalStatus As String
        Public Property ProofDescription As String
        Public Property MaritalStatusID As Integer
        Public Property SSN As String
        Public Property PreviousMarriageLocation As String
        Public Property FatherBirthLocation As String
        Public Property FatherName As String
        ''' <summary>
        ''' Integer properties such as FatherPOB, MotherPOB, State and RaceID have no Nothing value,
        ''' so an unset one is stored as 0, not NULL.
        ''' </summary>
        Public Property FatherPOB As Integer
        Public Property MotherBirthLocation As String
        Public Property MotherName As String
        Public Property MotherPOB As Integer
        Public Property Street As String
        Public Property City As String
        Public Property State As Integer
        Public Property Zip As String
        Public Property AltCity As String
        Public Property AltCounty As String
        Public Property BirthName As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property AltLastName As String
        Public Property FelonyLocation As String
        Public Property HasFelonyConviction As String
    End Class

End Namespace
