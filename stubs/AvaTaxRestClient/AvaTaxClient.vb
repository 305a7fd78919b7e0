' Stand-in for the tax service's REST client library (namespace Avalara.AvaTax.RestClient). The
' real client sends each call to the service over the network; this one does the service's work
' inside the process, with one store of documents shared by every client, and figures tax from a
' small table of region rates. Only the calls that the add-on's routines make are here.
Imports System.Globalization

Public Class AvaTaxClient

    Private Class KeptDocument
        Public CompanyCode As String
        Public Model As TransactionModel
    End Class

    Private Shared ReadOnly Companies As CompanyModel() = {
        New CompanyModel With {.id = 7002, .companyCode = "CEDARRIDGE"},
        New CompanyModel With {.id = 7001, .companyCode = "ALPINE"}}
    Private Shared ReadOnly RegionRates As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase) From {
        {"GA", 0.07D}, {"WA", 0.065D}, {"CA", 0.0725D}, {"TX", 0.0625D}, {"NY", 0.04D}}
    Private Shared ReadOnly Documents As New List(Of KeptDocument)
    Private Shared NextId As Long = 1000

    Private mCredentialsGiven As Boolean

    ''' <summary>
    ''' All four arguments are dropped here, while the real client uses the environment to pick the
    ''' service address and sends the application name, version and machine name with each request.
    ''' </summary>
    Public Sub New(appName As String, appVersion As String, machineName As String, environment As AvaTaxEnvironment)
    End Sub

    Public Function WithSecurity(username As String, password As String) As AvaTaxClient
        mCredentialsGiven = username <> "" AndAlso password <> ""
        Return Me
    End Function

    Public Function WithSecurity(accountId As Integer, licenseKey As String) As AvaTaxClient
        mCredentialsGiven = accountId <> 0 AndAlso licenseKey <> ""
        Return Me
    End Function

    Private Sub RequireCredentials()
        If Not mCredentialsGiven Then Throw New AvaTaxError("AuthenticationIncomplete", "No credentials were given.")
    End Sub

    ''' <summary>
    ''' Gives an empty result without calling anything or checking credentials, while the real ping
    ''' asks the service and reports, among other things, whether the credentials were accepted.
    ''' </summary>
    Public Function Ping() As PingResultModel
        Return New PingResultModel
    End Function

    ''' <summary>
    ''' Only the orderBy text companyCode ASC is honoured, and include, filter, top and skip are
    ''' ignored, while the real call passes them all to the service, which filters and pages the
    ''' list.
    ''' </summary>
    Public Function QueryCompanies(include As String, filter As String, top As Integer?, skip As Integer?, orderBy As String) As FetchResult(Of CompanyModel)
        RequireCredentials()
        Dim list = Companies.ToList
        If orderBy = "companyCode ASC" Then list = list.OrderBy(Function(c) c.companyCode, StringComparer.Ordinal).ToList
        Return New FetchResult(Of CompanyModel) With {.value = list}
    End Function

    ''' <summary>
    ''' Tax is each line's amount times the rate of the destination region, nothing when the
    ''' document carries an exemption number or a customer usage type. A sales order is figured
    ''' but not kept; any other type replaces the kept document of the same company and code,
    ''' unless that one is committed.
    ''' </summary>
    Public Function CreateTransaction(include As String, model As CreateTransactionModel) As TransactionModel
        RequireCredentials()
        If Not Companies.Any(Function(c) c.companyCode = model.companyCode) Then
            Throw New AvaTaxError("CompanyNotFoundError", "Company " & model.companyCode & " was not found.")
        End If
        Dim destination = If(model.addresses?.shipTo, model.addresses?.singleLocation)
        Dim rate As Decimal = 0
        If destination?.region IsNot Nothing Then RegionRates.TryGetValue(destination.region, rate)
        If model.exemptionNo <> "" OrElse model.customerUsageType <> "" Then rate = 0
        Dim amount As Decimal = 0
        Dim tax As Decimal = 0
        For Each line In If(model.lines, New List(Of LineItemModel))
            amount += line.amount
            tax += Math.Round(line.amount * rate, 2)
        Next
        Dim result As New TransactionModel With {.code = model.code, .type = model.type,
            .status = If(model.commit.GetValueOrDefault, DocumentStatus.Committed, DocumentStatus.Saved),
            .totalAmount = amount, .totalTax = tax, .totalTaxCalculated = tax}
        If model.type = DocumentType.SalesOrder Then Return result
        SyncLock Documents
            Dim kept = Find(model.companyCode, model.code, DocumentType.Any)
            If kept IsNot Nothing Then
                If kept.Model.status = DocumentStatus.Committed Then
                    Throw New AvaTaxError("CannotModifyLockedTransaction", "Document " & model.code & " is committed.")
                End If
                kept.Model.status = DocumentStatus.Adjusted
            End If
            NextId += 1
            result.id = NextId
            Documents.Add(New KeptDocument With {.CompanyCode = model.companyCode, .Model = result})
        End SyncLock
        Return result
    End Function

    Public Function GetTransactionById(id As Long, include As String) As TransactionModel
        RequireCredentials()
        SyncLock Documents
            Dim kept = Documents.FirstOrDefault(Function(d) d.Model.id = id)
            If kept Is Nothing Then Throw New AvaTaxError("EntityNotFoundError", "Transaction " & id & " was not found.")
            Return kept.Model
        End SyncLock
    End Function

    Public Function CommitTransaction(companyCode As String, transactionCode As String, documentType As DocumentType, model As CommitTransactionModel) As TransactionModel
        Return Found(SetStatus(companyCode, transactionCode, documentType, If(model.commit.GetValueOrDefault, DocumentStatus.Committed, DocumentStatus.Saved)), transactionCode)
    End Function

    Public Function UncommitTransaction(companyCode As String, transactionCode As String, documentType As DocumentType) As TransactionModel
        Return Found(SetStatus(companyCode, transactionCode, documentType, DocumentStatus.Saved), transactionCode)
    End Function

    ''' <summary>Gives Nothing, which its caller reads as a failed void, when no document has that code.</summary>
    Public Function VoidTransaction(companyCode As String, transactionCode As String, documentType As DocumentType, model As VoidTransactionModel) As TransactionModel
        ' The real client throws AvaTaxError here for an unknown code, because the service answers
        ' with an error, instead of giving Nothing.
        Return SetStatus(companyCode, transactionCode, documentType, DocumentStatus.Cancelled)
    End Function

    ''' <summary>One candidate in mixed case, or none when the city, region or postal code is missing.</summary>
    Public Function ResolveAddress(line1 As String, line2 As String, line3 As String, city As String, region As String, postalCode As String, country As String, textCase As TextCase) As AddressResolutionModel
        RequireCredentials()
        Dim result As New AddressResolutionModel
        If city <> "" AndAlso region <> "" AndAlso postalCode <> "" Then
            result.validatedAddresses.Add(New ValidatedAddressInfo With {.line1 = Mixed(line1), .line2 = Mixed(line2), .line3 = Mixed(line3),
                .city = Mixed(city), .region = region.ToUpperInvariant, .postalCode = postalCode.ToUpperInvariant, .country = country?.ToUpperInvariant})
        End If
        Return result
    End Function

    Private Shared Function Mixed(text As String) As String
        Return If(text Is Nothing, Nothing, CultureInfo.InvariantCulture.TextInfo.ToTitleCase(text.ToLowerInvariant))
    End Function

    Private Shared Function Find(companyCode As String, code As String, type As DocumentType) As KeptDocument
        Return Documents.LastOrDefault(Function(d) d.CompanyCode = companyCode AndAlso d.Model.code = code AndAlso
            d.Model.status <> DocumentStatus.Adjusted AndAlso (type = DocumentType.Any OrElse d.Model.type = type))
    End Function

    Private Function SetStatus(companyCode As String, code As String, type As DocumentType, status As DocumentStatus) As TransactionModel
        RequireCredentials()
        SyncLock Documents
            Dim kept = Find(companyCode, code, type)
            If kept Is Nothing Then Return Nothing
            kept.Model.status = status
            Return kept.Model
        End SyncLock
    End Function

    Private Shared Function Found(model As TransactionModel, code As String) As TransactionModel
        If model Is Nothing Then Throw New AvaTaxError("EntityNotFoundError", "Document " & code & " was not found.")
        Return model
    End Function

End Class
