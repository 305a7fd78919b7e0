' One test for each job of the add-on, through its routines as the example program joins them, on
' a copy of the sample company and the stand-in tax service.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers for the tests that touch the company, so that each such test opens its own copy and
''' client instead of relying on globals an earlier test left.
''' </summary>
Friend Module TestCompany
    ''' <summary>
    ''' Counts the copies opened in the run; the assembly attribute turns off parallel tests, so
    ''' only one test at a time touches this counter and the globals.
    ''' </summary>
    Private Opened As Integer

    ''' <summary>
    ''' Opens a new copy of the sample company as the example does and connects to the service. The
    ''' service keeps its documents for the whole run, so each copy's references get their own suffix.
    ''' </summary>
    Friend Function OpenNewCompany() As String
        Dim Folder As String = Program.CopySampleCompany()
        Program.OpenCompany(Folder)
        Opened += 1
        ' Each element is read out, suffixed and stored back, which holds whether Transaction is a
        ' structure or a class; the first copy turns a reference R into R-1.
        For i = 0 To gblTransactions.Count - 1
            Dim t As Transaction = gblTransactions(i)
            t.Reference = t.Reference & "-" & Opened
            gblTransactions(i) = t
        Next
        InitializeClientService()
        Return Folder
    End Function

    Friend Sub CommitOnService(ByVal t As Transaction)
        ' The code joins customer ID and reference with a colon, as Program.Main passes them to
        ' DeleteTransaction, and DocumentType.Any lets the stub match a document of any type.
        gblLocalClient.CommitTransaction(gblSage50CompanyCode, t.CustomerID & ":" & t.Reference, DocumentType.Any, New CommitTransactionModel With {.commit = True})
    End Sub

    Friend Function StoredTax(ByVal Folder As String, ByVal Record As Integer) As String
        ' Takes the record by its position, so record n must be the nth Transaction element; the
        ' attribute comes back as the saved text, such as 0.00.
        Return XDocument.Load(IO.Path.Combine(Folder, "Company.xml")).Root.<Transaction>(Record - 1).@Tax
    End Function
End Module

Public Class JobTests

    <Fact>
    Public Sub InitializeClientService_SetsClientWithEitherSecurityMethod()
        OpenNewCompany()
        ' Ping needs no credentials in the stub, so it is QueryCompanies, which does need them,
        ' that proves the client got working ones.
        Assert.NotNull(gblLocalClient.Ping())
        Assert.NotEmpty(gblLocalClient.QueryCompanies(Nothing, Nothing, Nothing, Nothing, Nothing).value)
        gblAvalaraSecurityMethod = "UsernamePassword"
        gblAvalaraUsername = "clerk"
        gblAvalaraPassword = "secret"
        InitializeClientService()
        Assert.NotEmpty(gblLocalClient.QueryCompanies(Nothing, Nothing, Nothing, Nothing, Nothing).value)
        ' A non-numeric account gives account 0, which the service takes as no credentials.
        gblAvalaraSecurityMethod = "AccountKey"
        gblAvalaraAccount = "12a"
        InitializeClientService()
        Assert.Throws(Of AvaTaxError)(Function() gblLocalClient.QueryCompanies(Nothing, Nothing, Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub GetCompanyID_FindsCompanyCodeAndKeepsIdWithoutSecurityData()
        OpenNewCompany()
        ' The id is reset before each call so that a value left from earlier can't make the check
        ' pass; 7002 is the stub's id for company code CEDARRIDGE.
        gblSage50CompanyID = 0
        GetCompanyID()
        Assert.Equal(7002, gblSage50CompanyID)
        gblSage50CompanyID = 0
        gblAvalaraKey = ""
        GetCompanyID()
        Assert.Equal(0, gblSage50CompanyID)
    End Sub

    <Fact>
    Public Sub ComputeTaxes_ComputesAndWritesChangedTaxBack()
        Dim Folder As String = OpenNewCompany()
        Dim Models As New List(Of TransactionModel)
        ' Three entries are sent and two count as updated; the third comes back with tax 0 and
        ' RestID 0, and in the stub only the documents it keeps get an id.
        Assert.Equal("3 AvaTax transactions processed successfully.  2 Sage50 transactions updated.", ComputeTaxes(Models))
        Assert.Equal({17.23, -1.62, 0.0}, gblTransactions.Select(Function(t) Math.Round(t.Tax, 2)))
        Assert.Equal({282.19, -26.61, 350.0}, gblTransactions.Select(Function(t) Math.Round(t.Amount, 2)))
        Assert.Equal({"Saved", "Saved", "Tax Computed"}, gblTransactions.Select(Function(t) t.MyStatus))
        Assert.Equal(Models(0).id, gblTransactions(0).RestID)
        Assert.Equal(0, gblTransactions(2).RestID)
        Assert.Equal("17.23", StoredTax(Folder, 1))
        Assert.Equal("0.00", StoredTax(Folder, 3))
        Dim Unknown As Transaction = gblTransactions(0)
        ' The stub never gives id 999999, because its ids start at 1001; the three copies are
        ' Cancelled, Committed, and Saved with RestStatus Committed.
        Unknown.RestID = 999999
        For Each Status As String In {"Cancelled", "Committed"}
            Unknown.MyStatus = Status
            gblTransactions.Add(Unknown)
        Next
        Unknown.RestStatus = "Committed"
        Unknown.MyStatus = "Saved"
        gblTransactions.Add(Unknown)
        ' Of the six entries only four count as processed and none updates the company file, and
        ' the list keeps all six.
        Assert.Equal("4 AvaTax transactions processed successfully.  0 Sage50 transactions updated.", ComputeTaxes(Models))
        Assert.Equal(6, gblTransactions.Count)
        gblTransactions = New List(Of Transaction)
        Assert.Equal("No transaction selected", ComputeTaxes(Models))
    End Sub

    <Fact>
    Public Sub CommitTaxes_CommitsDocumentsAndCounts()
        OpenNewCompany()
        Dim Models As New List(Of TransactionModel)
        ComputeTaxes(Models)
        ' Entry 3 has no document on the service, so it is dropped first, just as Program.Main
        ' drops entries with RestID 0 before committing.
        gblTransactions.RemoveAt(2)
        Assert.Equal("2 AvaTax transactions committed successfully.", CommitTaxes(Models))
        ' GetTransactionById throws for an id the stub doesn't keep, so both RestIDs must point at
        ' kept documents.
        Assert.All(gblTransactions, Sub(t) Assert.Equal(DocumentStatus.Committed, gblLocalClient.GetTransactionById(t.RestID, Nothing).status))
    End Sub

    <Fact>
    Public Sub UpdateDisplayedTransactions_TakesStatusFromService()
        OpenNewCompany()
        ComputeTaxes(New List(Of TransactionModel))
        Dim Unknown As Transaction = gblTransactions(1)
        ' A copy pointing at an id the service never gave; UpdateDisplayedTransactions sets it
        ' back to New, the fourth expected status.
        Unknown.RestID = 999999
        Unknown.MyStatus = "Saved"
        gblTransactions.Add(Unknown)
        ' Committed straight on the service, so the Committed shown afterwards can only come from
        ' reading the service.
        CommitOnService(gblTransactions(0))
        UpdateDisplayedTransactions()
        Assert.Equal({"Committed", "Saved", "Tax Computed", "New"}, gblTransactions.Select(Function(t) t.MyStatus))
        Assert.Equal("Committed", gblTransactions(0).RestStatus)
    End Sub

    <Fact>
    Public Sub DeleteTransaction_VoidsDocumentAndRefusesUnknownCode()
        OpenNewCompany()
        ComputeTaxes(New List(Of TransactionModel))
        Dim Invoice As Transaction = gblTransactions(0)
        Assert.True(DeleteTransaction(Invoice.CustomerID & ":" & Invoice.Reference))
        ' The stub's void marks the document Cancelled but keeps it, so it can still be fetched by
        ' its id.
        Assert.Equal(DocumentStatus.Cancelled, gblLocalClient.GetTransactionById(Invoice.RestID, Nothing).status)
        ' No document has this code, so the stub's void gives Nothing and DeleteTransaction
        ' reports False.
        Assert.False(DeleteTransaction("NOSUCH:0"))
    End Sub

    <Fact>
    Public Sub AvaTaxErrorDialog_ShowsTitleMessageAndCode()
        ' The dialog is built but never shown; its text area must hold both the message and the
        ' code that the AvaTaxError carries.
        Using Dialog As New frmAvaTaxError("Compute Tax", New AvaTaxError("CompanyNotFoundError", "Company NOSUCH was not found."))
            Assert.Equal("Compute Tax", Dialog.Text)
            Assert.True(Dialog.txtError.ReadOnly)
            Assert.Contains("Company NOSUCH was not found.", Dialog.txtError.Text)
            Assert.Contains("Error code: CompanyNotFoundError", Dialog.txtError.Text)
            Assert.Equal(DialogResult.OK, Dialog.btnOK.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub GetDateRange_GivesOpenPeriod()
        OpenNewCompany()
        Dim StartDate, EndDate As Date
        gblDefaultTransactionDateRange = "Sage50 Open Period"
        GetDateRange(StartDate, EndDate)
        Assert.Equal(New Date(2026, 12, 1), StartDate)
        Assert.Equal(New Date(2026, 12, 31), EndDate)
    End Sub

    <Fact>
    Public Sub VersionInfo_ReadsCompanyVersionFile()
        Dim Folder As String = OpenNewCompany()
        Dim Flavor As String = ""
        Dim Version As Double
        VersionInfo(Folder, Flavor, Version)
        Assert.Equal("Complete 2021", Flavor)
        Assert.Equal(2021, Version)
        Assert.Equal(2021, PeachtreeVersion(IO.Path.Combine(Folder, "VERSION.TXT")))
    End Sub

    ''' <summary>
    ''' Exposes the protected Paint and Edit of the column style so that the test can call them
    ''' directly for row 0.
    ''' </summary>
    Private Class PaintedColumn
        Inherits HeaderAndDataAlignColumn
        Friend Sub PaintCell(ByVal g As Graphics, ByVal Bounds As Rectangle, ByVal Source As CurrencyManager)
            Paint(g, Bounds, Source, 0, Brushes.White, Brushes.Black, False)
        End Sub
        Friend Sub EditCell(ByVal Source As CurrencyManager)
            Edit(Source, 0, New Rectangle(0, 0, 120, 20), False, Nothing, True)
        End Sub
    End Class

    <Fact>
    Public Sub HeaderAndDataAlignColumn_PaintsFormattedDecimalAlignedAndEditsUpperCase()
        Dim Table As New DataTable
        Table.Columns.Add("Amount", GetType(Decimal))
        Table.Rows.Add(2.5D)
        Dim Context As New BindingContext
        Dim Source = DirectCast(Context(Table), CurrencyManager)
        Dim Column As New PaintedColumn With {.Format = "0.00", .DataAlignment = HorizontalAlignment.Right}
        Column.PropertyDescriptor = Source.GetItemProperties()("Amount")
        Dim Bounds As New Rectangle(0, 0, 120, 20)
        Using Painted As New Bitmap(120, 20), Expected As New Bitmap(120, 20)
            Using g = Graphics.FromImage(Painted)
                Column.PaintCell(g, Bounds, Source)
            End Using
            ' The expected cell: 2.5 under format 0.00 reads 2.50, drawn far-aligned in the
            ' 120-pixel cell less 5 pixels on each side, which is a box from 5 to 115.
            Using g = Graphics.FromImage(Expected), Format As New StringFormat With {.Alignment = StringAlignment.Far}
                g.FillRectangle(Brushes.White, Bounds)
                g.DrawString("2.50", Column.TextBox.Font, Brushes.Black, New Rectangle(5, 0, 110, 20), Format)
            End Using
            For x = 0 To 119
                For y = 0 To 19
                    Assert.Equal(Expected.GetPixel(x, y), Painted.GetPixel(x, y))
                Next
            Next
        End Using
        ' The base Edit places the column's TextBox in its grid.
        Dim Style As New DataGridTableStyle With {.MappingName = Table.TableName}
        Column.MappingName = "Amount"
        Style.GridColumnStyles.Add(Column)
        ' The base Edit needs a grid bound to the same table that holds the column, through a
        ' style matched to it by MappingName.
        Using Grid As New DataGrid With {.BindingContext = Context, .DataSource = Table}
            Grid.TableStyles.Add(Style)
            Column.EditCell(Source)
        End Using
        Assert.Equal(CharacterCasing.Upper, Column.TextBox.CharacterCasing)
        Assert.Equal(HorizontalAlignment.Right, Column.TextBox.TextAlign)
    End Sub

End Class
