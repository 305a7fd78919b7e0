' Example caller of the add-on's routines. The add-on's forms are not among these files, so this
' program does their part (the settings, the company and the list of its transactions) and then
' runs the jobs in the order a user meets them, printing what each returns. The tax service is the
' stand-in in stubs/, and the company a copy of the sample company there, or the folder given as
' the first argument.

Module Program

    ''' <summary>
    ''' Copies the sample company that ships beside the program into a new temporary folder.
    ''' </summary>
    Friend Function CopySampleCompany() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Sage50Company-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        For Each FileName In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sage50Company"))
            IO.File.Copy(FileName, IO.Path.Combine(Folder, IO.Path.GetFileName(FileName)))
        Next
        Return Folder
    End Function

    ''' <summary>
    ''' Leaves the settings as the settings form would and lists the company's transactions as the
    ''' main form would: MyStatus New, or Unposted for a transaction not yet posted.
    ''' </summary>
    Friend Sub OpenCompany(ByVal Folder As String)
        gblAvalaraEnvironment = "Sandbox"
        gblAvalaraSecurityMethod = "AccountKey"
        gblAvalaraAccount = "2000134479"
        gblAvalaraKey = "1A2B3C4D5E6F7A8B"
        gblAlwaysVerifyAddresses = True
        gblSage50CompanyCode = "CEDARRIDGE"
        gblSage50CompanyPath = Folder
        gblCustomers = {New Customers With {.CustomerID = "MILLER"},
                        New Customers With {.CustomerID = "LINCOLNHS", .EntityUseCode = "E", .CodeDescription = "Charitable organization"}}
        gblNumberOfCustomerRecords = gblCustomers.Length
        gblTransactions = New List(Of Transaction)
        For Each Record In XDocument.Load(IO.Path.Combine(Folder, "Company.xml")).Root.<Transaction>
            gblTransactions.Add(New Transaction With {.NRecord = CInt(Record.@Record), .MyType = Record.@Type, .TrxDate = Record.@Date,
                .Reference = Record.@Reference, .CustomerID = Record.@Customer, .CustomerName = Record.@CustomerName,
                .Tax = Val(Record.@Tax), .Amount = Val(Record.@Amount), .MyStatus = If(Record.@Posted = "False", "Unposted", "New")})
        Next
        gblNTransactions = gblTransactions.Count
    End Sub

    Private Sub PrintTransactions()
        For Each t In gblTransactions
            Console.WriteLine("  {0,-8} Tax {1,8:0.00}  Amount {2,8:0.00}  {3,-13} RestID {4}", t.Reference, t.Tax, t.Amount, t.MyStatus, t.RestID)
        Next
    End Sub

    Sub Main(ByVal args As String())
        Dim Folder As String = If(args.Length > 0, args(0), CopySampleCompany())
        OpenCompany(Folder)
        Console.WriteLine("Company folder: " & Folder)

        Dim Flavor As String = ""
        Dim Version As Double
        VersionInfo(Folder, Flavor, Version)
        Console.WriteLine("Sage 50 flavor: " & Flavor & ", version " & Version)
        Dim StartDate, EndDate As Date
        gblDefaultTransactionDateRange = "Sage50 Open Period"
        GetDateRange(StartDate, EndDate)
        Console.WriteLine("Sage50 Open Period: " & StartDate.ToString("yyyy-MM-dd") & " to " & EndDate.ToString("yyyy-MM-dd"))

        InitializeClientService()
        GetCompanyID()
        Console.WriteLine("Company " & gblSage50CompanyCode & " has ID " & gblSage50CompanyID & " on the tax service")

        Dim Models As New List(Of TransactionModel)
        Console.WriteLine("ComputeTaxes: " & ComputeTaxes(Models))
        PrintTransactions()
        Dim Invoice As Transaction = gblTransactions(0)
        Dim Stored As XElement = XDocument.Load(IO.Path.Combine(Folder, "Company.xml")).Root.<Transaction>.First(Function(r) r.@Reference = Invoice.Reference)
        Console.WriteLine("Company data for " & Invoice.Reference & ": Tax " & Stored.@Tax & ", Amount " & Stored.@Amount)

        ' As the list's selection would, only the entries with a document on the service are committed.
        Dim Listed As List(Of Transaction) = gblTransactions
        gblTransactions = Listed.Where(Function(t) t.RestID <> 0).ToList
        Console.WriteLine("CommitTaxes: " & CommitTaxes(Models))
        gblTransactions = Listed
        UpdateDisplayedTransactions()
        Console.WriteLine("UpdateDisplayedTransactions:")
        PrintTransactions()

        Console.WriteLine("DeleteTransaction " & Invoice.CustomerID & ":" & Invoice.Reference & ": " & DeleteTransaction(Invoice.CustomerID & ":" & Invoice.Reference))
        Console.WriteLine("DeleteTransaction NOSUCH:0: " & DeleteTransaction("NOSUCH:0"))
        UpdateDisplayedTransactions()
        Console.WriteLine("UpdateDisplayedTransactions:")
        PrintTransactions()

        gblTransactions = New List(Of Transaction)
        Console.WriteLine("ComputeTaxes on an empty list: " & ComputeTaxes(Models))
    End Sub

End Module
