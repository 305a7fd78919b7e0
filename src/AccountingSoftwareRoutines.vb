' Reads and writes the open Sage 50 company for the tax routines: its own address, its open
' accounting period and, for one transaction record, the ship-to address, the lines, the date and
' the tax. The company's data is the file Company.xml in the folder gblSage50CompanyPath.
Imports System.Xml.Linq
Imports Avalara.AvaTax.RestClient

Friend Class AccountingSoftwareRoutines

    Private Function CompanyFile() As String
        Return gblSage50CompanyPath & "\Company.xml"
    End Function

    Private Function LoadCompany() As XDocument
        Return XDocument.Parse(System.IO.File.ReadAllText(CompanyFile()))
    End Function

    ''' <summary>
    ''' The transaction record with the given number (Transaction.NRecord, 1-based), or Nothing.
    ''' </summary>
    Private Function TransactionRecord(ByVal Company As XDocument, ByVal RecordNumber As Integer) As XElement
        Return Company.Root.<Transaction>.FirstOrDefault(Function(t) Val(t.@Record) = RecordNumber)
    End Function

    Private Function Address(ByVal Element As XElement) As AddressLocationInfo
        If Element Is Nothing Then Return Nothing
        Return New AddressLocationInfo With {.line1 = Element.@line1, .line2 = Element.@line2, .city = Element.@city,
            .region = Element.@region, .postalCode = Element.@postalCode, .country = Element.@country}
    End Function

    ''' <summary>
    ''' The company's open accounting period; False when the company data can't be read.
    ''' </summary>
    Friend Function GetCurrentDates(ByRef StartDate As Date, ByRef EndDate As Date) As Boolean
        Try
            Dim Period As XElement = LoadCompany().Root.<OpenPeriod>.First
            StartDate = CDate(Period.Attribute("Start"))
            EndDate = CDate(Period.Attribute("End"))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Function GetShipFromAddress() As AddressLocationInfo
        Return Address(LoadCompany().Root.<Address>.FirstOrDefault)
    End Function

    Friend Function GetShipToAddress(ByVal RecordNumber As Integer) As AddressLocationInfo
        Return Address(TransactionRecord(LoadCompany(), RecordNumber)?.<ShipTo>.FirstOrDefault)
    End Function

    ''' <summary>
    ''' One line per item line, then one for freight above 0. An item's tax code is its entry in
    ''' gblItemTaxCodes, else the default of its class; freight takes the code that gblShipOptions
    ''' holds for the ship method. On a Sales Credit Memo ref1 holds the record of the original
    ''' invoice. Nothing for an unknown record.
    ''' </summary>
    Friend Function GetTransactionLines(ByVal RecordNumber As Integer) As List(Of LineItemModel)
        Dim Company As XDocument = LoadCompany()
        Dim Trx As XElement = TransactionRecord(Company, RecordNumber)
        If Trx Is Nothing Then Return Nothing
        Dim Lines As New List(Of LineItemModel)
        For Each Line In Trx.<Line>
            Dim ItemID As String = Line.@Item
            Dim Code As String = ""
            For i = 0 To gblNumberOfItemTaxCodeRecords - 1
                If gblItemTaxCodes(i).ItemID = ItemID Then
                    Code = gblItemTaxCodes(i).TaxCode
                    Exit For
                End If
            Next
            If Code = "" Then
                Code = DefaultTaxCodeForItemClass(Val(Company.Root.<Item>.FirstOrDefault(Function(x) x.@ID = ItemID)?.@Class))
            End If
            Dim LineItem As New LineItemModel With {.number = CStr(Lines.Count + 1), .itemCode = ItemID, .description = Line.@Description,
                .quantity = CDec(Val(Line.@Quantity)), .amount = CDec(Val(Line.@Amount)), .taxCode = Code}
            If Trx.@Type = "Sales Credit Memo" Then LineItem.ref1 = Trx.@Invoice
            Lines.Add(LineItem)
        Next
        If Val(Trx.@Freight) > 0 Then
            Dim FreightCode As String = ""
            For Each o In gblShipOptions
                If o.ShipMethod <> "" And o.ShipMethod = Trx.@ShipMethod Then FreightCode = o.TaxCode
            Next
            Lines.Add(New LineItemModel With {.number = CStr(Lines.Count + 1), .itemCode = "Freight", .description = "Freight",
                .quantity = 1, .amount = CDec(Val(Trx.@Freight)), .taxCode = FreightCode})
        End If
        Return Lines
    End Function

    Friend Function GetTrxDate(ByVal RecordNumber As Integer) As DateTime
        Return CDate(TransactionRecord(LoadCompany(), RecordNumber).Attribute("Date"))
    End Function

    ''' <summary>
    ''' Writes gblSelectedTransaction's Tax and Amount into its record and saves the company data.
    ''' </summary>
    Friend Sub UpdateSage50Tax()
        Dim Company As XDocument = LoadCompany()
        Dim Trx As XElement = TransactionRecord(Company, gblSelectedTransaction.NRecord)
        Trx.SetAttributeValue("Tax", gblSelectedTransaction.Tax)
        Trx.SetAttributeValue("Amount", gblSelectedTransaction.Amount)
        Using Writer As New System.IO.StreamWriter(CompanyFile())
            Company.Save(Writer)
        End Using
    End Sub

End Class
