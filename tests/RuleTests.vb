' Tests of the rules, branches and error paths that the jobs rest on.

Public Class RuleTests

    ''' <summary>
    ''' Walks gblDefaultTransactionDateRange through each named range and checks the pair
    ''' GetDateRange fills in through its ByRef arguments, so each call overwrites the previous
    ''' pair.
    ''' </summary>
    <Fact>
    Public Sub GetDateRange_GivesEachRangeAndFallsBackToThisMonth()
        Dim StartDate, EndDate As Date
        Dim FirstOfMonth As Date = New Date(Today.Year, Today.Month, 1)
        ' The company path points at a uniquely named temp folder that is never created, so the
        ' open period cannot be read and the test expects the current calendar month instead; on
        ' 14 March that gives 1 March to 31 March, because the first of next month minus one day
        ' is the month's last day.
        gblSage50CompanyPath = IO.Path.Combine(IO.Path.GetTempPath(), "NoSuchCompany-" & Guid.NewGuid.ToString("N"))
        gblDefaultTransactionDateRange = "Sage50 Open Period"
        GetDateRange(StartDate, EndDate)
        Assert.Equal({FirstOfMonth, FirstOfMonth.AddMonths(1).AddDays(-1)}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "All"
        GetDateRange(StartDate, EndDate)
        Assert.Equal({New Date(1991, 1, 1), New Date(2099, 12, 31)}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "This Year"
        GetDateRange(StartDate, EndDate)
        Assert.Equal({New Date(Today.Year, 1, 1), New Date(Today.Year, 12, 31)}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "Last 6 Months"
        GetDateRange(StartDate, EndDate)
        ' Six months counted inclusively: the current month plus the five before it, so in March
        ' the range runs from 1 October to 31 March.
        Assert.Equal({FirstOfMonth.AddMonths(-5), FirstOfMonth.AddMonths(1).AddDays(-1)}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "Last 2 Weeks"
        GetDateRange(StartDate, EndDate)
        ' Rolling ranges end today and count today as one of their days, so two weeks starts 13
        ' days back and 30 days starts 29 days back.
        Assert.Equal({Today.AddDays(-13), Today}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "Last 30 Days"
        GetDateRange(StartDate, EndDate)
        Assert.Equal({Today.AddDays(-29), Today}, {StartDate, EndDate})
        gblDefaultTransactionDateRange = "Next Week"
        GetDateRange(StartDate, EndDate)
        ' A name outside the cases above is expected to give a single-day range of today.
        Assert.Equal({Today, Today}, {StartDate, EndDate})
    End Sub

    ''' <summary>
    ''' Each case writes a VERSION.TXT whose first line is the input and checks the flavor text and
    ''' the numeric version that VersionInfo derives from it; the last case expects the flavor
    ''' "Unknown: 99 2012" and the version 2012.
    ''' </summary>
    <Theory>
    <InlineData("8", "Accounting", 4)>
    <InlineData("F8.8", "Accounting", 5.2)>
    <InlineData("12.11", "Accounting (V9)", 9)>
    <InlineData("24.202", "Complete 2014.2", 2014.2)>
    <InlineData("22.54", "Manufacturing (V11.5)", 11.5)>
    <InlineData("22.99", "Unknown: 99 2012", 2012)>
    Public Sub VersionInfo_TurnsFirstLineIntoFlavorAndVersion(ByVal FirstLine As String, ByVal ExpectedFlavor As String, ByVal ExpectedVersion As Double)
        ' A unique folder per case keeps one case's VERSION.TXT from being read by another.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Sage50Version-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "VERSION.TXT"), FirstLine & vbCrLf)
        Dim Flavor As String = ""
        Dim Version As Double
        VersionInfo(Folder, Flavor, Version)
        Assert.Equal(ExpectedFlavor, Flavor)
        ' Precision 6 compares the doubles to six decimal places, so values such as 5.2 and 2014.2
        ' match despite binary rounding.
        Assert.Equal(ExpectedVersion, Version, 6)
    End Sub

    <Fact>
    Public Sub IncrementNumber_IncrementsTrailingDigits()
        ' Only the trailing run of digits is incremented and leading zeros are not kept, so "007"
        ' becomes "8" and "INV0099" becomes "INV100"; an empty string, or one with no trailing
        ' digits, gets "1" appended.
        Assert.Equal({"1", "124", "8", "INV1", "A13", "INV100"},
                     {"", "123", "007", "INV", "A12", "INV0099"}.Select(Function(n) IncrementNumber(n)))
    End Sub

    <Fact>
    Public Sub EncodedString_EscapesPercentFirst()
        ' The input's own "%" appears exactly once as "%25"; had it been escaped after the others,
        ' the "%" in "%20" would have turned into "%2520".
        Assert.Equal("a%20b%2Fc%25%2B%3F%23", EncodedString("a b/c%+?#"))
    End Sub

    <Fact>
    Public Sub DefaultTaxCodeForItemClass_MapsClassesToCodes()
        ' Item classes 0 to 8 map to three codes: classes 1, 2, 3 and 8 give P0000000, class 4
        ' gives S0000000, and the rest give O0000000.
        Assert.Equal({"O0000000", "P0000000", "P0000000", "P0000000", "S0000000", "O0000000", "O0000000", "O0000000", "P0000000"},
                     Enumerable.Range(0, 9).Select(Function(c) DefaultTaxCodeForItemClass(CShort(c))))
    End Sub

    <Fact>
    Public Sub SecurityDataSpecified_NeedsBothValuesOfTheChosenMethod()
        ' SecurityDataSpecified checks only the pair that belongs to gblAvalaraSecurityMethod. A
        ' blank password fails the username method even though a key is set, a blank key fails the
        ' account-key method, and an unrecognised method fails even when every value is filled.
        gblAvalaraUsername = "clerk"
        gblAvalaraPassword = ""
        gblAvalaraAccount = "2000134479"
        gblAvalaraKey = "1A2B3C4D5E6F7A8B"
        gblAvalaraSecurityMethod = "UsernamePassword"
        Assert.False(SecurityDataSpecified())
        gblAvalaraPassword = "secret"
        Assert.True(SecurityDataSpecified())
        gblAvalaraSecurityMethod = "AccountKey"
        Assert.True(SecurityDataSpecified())
        gblAvalaraKey = ""
        Assert.False(SecurityDataSpecified())
        gblAvalaraKey = "1A2B3C4D5E6F7A8B"
        gblAvalaraSecurityMethod = "Certificate"
        Assert.False(SecurityDataSpecified())
    End Sub

    Private Enum Shade
        ''' <summary>
        ''' Sky carries a Description attribute and Navy has none, so both paths of
        ''' GetEnumDescription are covered: the attribute text, or else the member name.
        ''' </summary>
        <ComponentModel.Description("Light blue")> Sky
        Navy
    End Enum

    <Fact>
    Public Sub StatusAndEnumDescriptions()
        Assert.Equal({"Inactive", "Active", "Test", "New", "Unknown"}, Enumerable.Range(0, 5).Select(Function(s) AccountStatusDescription(s)))
        Assert.Equal("Light blue", GetEnumDescription(Shade.Sky))
        Assert.Equal("Navy", GetEnumDescription(Shade.Navy))
    End Sub

    <Fact>
    Public Sub AddDebugLine_AppendsElapsedMillisecondsOnlyWhenEnabled()
        gblDebugMessage = ""
        gblDebugEnabled = False
        ' With debugging off, nothing may be appended to the message.
        AddDebugLine("Skipped")
        Assert.Equal("", gblDebugMessage)
        gblDebugEnabled = True
        ' Setting the start time 250 ms before now, in UTC milliseconds, makes the reported
        ' elapsed time at least 250. The pattern accepts 250 to 999 ms to allow for a slow run,
        ' and expects the entry to begin with CR LF.
        gblDebugStartTime = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond - 250
        AddDebugLine("Loaded")
        ' Debugging is switched off before the assert, so a failure still leaves it disabled for
        ' later tests.
        gblDebugEnabled = False
        Assert.Matches("^\r\nLoaded at (2[5-9]\d|[3-9]\d\d) MS\.$", gblDebugMessage)
    End Sub

    <Fact>
    Public Sub UnicodeBytes_RoundTripWithoutByteOrderMark()
        Dim Bytes As Byte() = UnicodeStringToBytes("Café €")
        ' Twelve bytes for six characters means two bytes per character and no byte order mark;
        ' 67, 0 for "C" shows little-endian UTF-16.
        Assert.Equal(12, Bytes.Length)
        Assert.Equal(Of Byte)({67, 0}, Bytes.Take(2))
        Assert.Equal("Café €", UnicodeBytesToString(Bytes))
    End Sub

    <Fact>
    Public Sub GetTransactionLines_TaxCodesRef1AndShipOptions()
        Dim Folder As String = OpenNewCompany()
        Dim Routines As New AccountingSoftwareRoutines
        Dim ShipOptionsFile As String = GetAppPath() & "\ShipOptions.xml"
        Assert.True(IO.Directory.Exists(GetAppPath()))
        Try
            ' Before ShipOptions.xml exists, reading it leaves every ship option without a method.
            ReadXMLShipOptions()
            Assert.All(gblShipOptions, Sub(o) Assert.Null(o.ShipMethod))
            ' Twelve options are written with UPS Ground first, so slot 0 holds UPS Ground and
            ' slots 1 to 9 hold Carrier 1 to 9; the assert checks slot 9.
            Dim Options As New XElement("ShipOptions", Enumerable.Range(1, 11).Select(Function(i) New XElement("ShipOption", New XElement("ShipMethod", "Carrier " & i), New XElement("TaxCode", "FR00000" & i))))
            Options.AddFirst(New XElement("ShipOption", New XElement("ShipMethod", "UPS Ground"), New XElement("TaxCode", "FR020100")))
            IO.File.WriteAllText(ShipOptionsFile, Options.ToString)
            ReadXMLShipOptions()
            Assert.Equal("Carrier 9", gblShipOptions(9).ShipMethod)
            gblItemTaxCodes = {New ItemTaxCode With {.ItemID = "PAINT-GAL", .TaxCode = "PC030000"}}
            gblNumberOfItemTaxCodeRecords = 1
            ' Transaction 1 gives a class-default line, the paint line with its item code
            ' overriding the default, another default line, and a freight line at 15.00 taxed with
            ' the UPS Ground code.
            Dim Lines As List(Of LineItemModel) = Routines.GetTransactionLines(1)
            Assert.Equal({"O0000000", "PC030000", "S0000000", "FR020100"}, Lines.Select(Function(l) l.taxCode))
            Assert.Equal(15D, Lines(3).amount)
            Assert.All(Lines, Sub(l) Assert.Null(l.ref1))
            ' The single line of transaction 2 carries ref1 "1", while an unknown transaction
            ' number returns Nothing rather than an empty list.
            Assert.Equal({"1"}, Routines.GetTransactionLines(2).Select(Function(l) l.ref1))
            Assert.Null(Routines.GetTransactionLines(99))
        Finally
            ' Cleanup removes the file and restores the count and a ten-slot option array, so
            ' later tests see the defaults.
            IO.File.Delete(ShipOptionsFile)
            gblNumberOfItemTaxCodeRecords = 0
            ReDim gblShipOptions(9)
        End Try
    End Sub

    <Fact>
    Public Sub ComputeTaxes_SkipsRemovedReadsBackCommittedAndWritesBackOnlyChangedTax()
        ' The second transaction is marked Removed, so two are processed and it is no longer
        ' listed afterwards. A second run updates nothing because the stored taxes already match,
        ' and once the invoice is committed on the service only one is processed and its committed
        ' model is read back.
        Dim Folder As String = OpenNewCompany()
        Dim Models As New List(Of TransactionModel)
        Dim Memo As Transaction = gblTransactions(1)
        Memo.MyStatus = "Removed"
        gblTransactions(1) = Memo
        Assert.Equal("2 AvaTax transactions processed successfully.  1 Sage50 transactions updated.", ComputeTaxes(Models))
        Assert.Equal({"INV1001", "INV1002"}, gblTransactions.Select(Function(t) t.Reference.Split("-"c)(0)))
        Assert.Equal("0.00", StoredTax(Folder, 2))
        Assert.Equal("2 AvaTax transactions processed successfully.  0 Sage50 transactions updated.", ComputeTaxes(Models))
        Dim Invoice As Transaction = gblTransactions(0)
        CommitOnService(Invoice)
        Invoice.MyStatus = "Committed"
        gblTransactions(0) = Invoice
        Assert.Equal("1 AvaTax transactions processed successfully.  0 Sage50 transactions updated.", ComputeTaxes(Models))
        Assert.Equal(Invoice.RestID, Models(0).id)
        Assert.Equal(DocumentStatus.Committed, Models(0).status)
    End Sub

    <Fact>
    Public Sub UpdateDisplayedTransactions_LeavesOutAdjustedDocuments()
        OpenNewCompany()
        ' Running ComputeTaxes twice gives the first transaction a new RestID; the stale copy is
        ' then added back, and UpdateDisplayedTransactions must drop it, leaving the three current
        ' entries.
        ComputeTaxes(New List(Of TransactionModel))
        Dim Replaced As Transaction = gblTransactions(0)
        ComputeTaxes(New List(Of TransactionModel))
        Assert.NotEqual(Replaced.RestID, gblTransactions(0).RestID)
        gblTransactions.Add(Replaced)
        UpdateDisplayedTransactions()
        Assert.Equal(3, gblTransactions.Count)
        Assert.DoesNotContain(gblTransactions, Function(t) t.RestID = Replaced.RestID)
    End Sub

    <Fact>
    Public Sub CommitTaxes_CountsOnlyCommitsAndSkipsCancelledAndCommittedEntries()
        OpenNewCompany()
        Dim Models As New List(Of TransactionModel)
        ' Cancelled and Committed entries are skipped, and the third entry is removed, so only the
        ' invoice is committed. The second call commits nothing, yet Models still gets an entry
        ' per transaction, with id 0 for the skipped memo, and the memo stays Saved on the local
        ' client.
        ComputeTaxes(Models)
        Dim Memo As Transaction = gblTransactions(1)
        Memo.MyStatus = "Cancelled"
        gblTransactions(1) = Memo
        gblTransactions.RemoveAt(2)
        Assert.Equal("1 AvaTax transactions committed successfully.", CommitTaxes(Models))
        Dim Invoice As Transaction = gblTransactions(0)
        Invoice.MyStatus = "Committed"
        gblTransactions(0) = Invoice
        Assert.Equal("0 AvaTax transactions committed successfully.", CommitTaxes(Models))
        Assert.Equal({Invoice.RestID, 0}, Models.Select(Function(m) m.id))
        Assert.Equal(DocumentStatus.Committed, Models(0).status)
        Assert.Equal(DocumentStatus.Saved, gblLocalClient.GetTransactionById(Memo.RestID, Nothing).status)
    End Sub

End Class
