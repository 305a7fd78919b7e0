' Drives all traffic with the AvaTax REST service for the add-in. It builds one shared client from
' the global settings, then uses it to compute, commit, void and refresh tax documents and to
' resolve ship-to addresses. InitializeClientService must run first, because every other routine
' calls through gblLocalClient. ComputeTaxes and CommitTaxes walk the global gblTransactions list,
' send each entry to the server, copy totals and status back, and return server models to the
' caller through a ByRef list. ComputeTaxes and UpdateDisplayedTransactions finish by replacing
' gblTransactions with a rebuilt list, which can leave entries out.
Imports Avalara.AvaTax.RestClient

Module AvalaraOperations

    'Routines to establish a client session with the Avalara server

    Friend Sub InitializeClientService()

        'Initialize client service with the correct machine name
        Dim AccountID As Integer
        ' Replaces any previous client, picks the environment by exact match on "Production" (any
        ' other value means Sandbox), sets credentials, then pings the server. Failures only show
        ' messages and nothing is returned, so callers cannot tell from here whether the client
        ' works.
        Dim PingResult As PingResultModel

        Try
            ' Cleared first so that, if construction below throws, a client built from earlier
            ' settings is not left in place.
            gblLocalClient = Nothing
            If gblAvalaraEnvironment = "Production" Then
                gblLocalClient = New LocalClient(gblSpecialName, gblPluginVersion, System.Environment.MachineName, AvaTaxEnvironment.Production)
            Else
                gblLocalClient = New LocalClient(gblSpecialName, gblPluginVersion, System.Environment.MachineName, AvaTaxEnvironment.Sandbox)
            End If
            AccountID = 0
            Try
                ' A non-numeric account setting makes CInt throw, and the account ID falls back to
                ' 0: "12345" gives 12345, but "12a" gives 0.
                AccountID = CInt(gblAvalaraAccount)
            Catch ex As Exception
                AccountID = 0
            End Try
            ' Only the exact value "UsernamePassword" selects user credentials; any other method
            ' pairs the numeric account ID with the license key.
            If gblAvalaraSecurityMethod = "UsernamePassword" Then
                gblLocalClient.WithSecurity(gblAvalaraUsername, gblAvalaraPassword)
            Else
                gblLocalClient.WithSecurity(AccountID, gblAvalaraKey)
            End If
        Catch ex As AvaTaxError
            ShowAvataxError("Initializing client service", ex)
        Catch ex As Exception
            MsgBox("General error initializing Client service: there may be a problem with your Internet connection:" & vbNewLine & ex.Message)
        End Try
        'This simple call doesn't check any results, but it does test if there is even an Internet connection to the server
        PingResult = Nothing
        Try
            ' If client creation failed above, gblLocalClient is Nothing here, so the call throws
            ' and both the catch message and the Nothing check below appear. A ping that returns
            ' Nothing without throwing shows only the second message.
            PingResult = gblLocalClient.Ping()
        Catch ex As Exception
            MsgBox("Ping of server failed:" & vbNewLine & ex.Message)
        End Try
        If PingResult Is Nothing Then
            MsgBox("Ping of server failed.  There may be a problem with your Internet connection.")
        End If
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------

    Friend Function ComputeTaxes(ByRef AvataxTransactions As List(Of TransactionModel)) As String
        ' Returns a summary with three counts: successes, AvaTax failures and documents written
        ' back. When gblTransactions is empty it returns "No transaction selected" and leaves
        ' AvataxTransactions untouched. Entries marked Removed are skipped and are absent from the
        ' rebuilt gblTransactions, while every other entry is carried over whether or not its call
        ' succeeded.
        Dim SourceSoftware As AccountingSoftwareRoutines
        Dim ObtainTax As Boolean
        Dim FetchSuccess As Integer
        Dim FetchFailure As Integer
        Dim TransactionsUpdated As Integer
        Dim RetString As String
        Dim TransactionPosted As Boolean
        Dim nt As List(Of Transaction)
        Dim rt As Transaction
        Dim ToPost As CreateTransactionModel
        Dim oTransaction As TransactionModel
        Dim RetrievedAddress As AddressesModel
        Dim MyShipToAddress As AddressLocationInfo
        Dim MyShipFromAddress As AddressLocationInfo
        Dim LineData As List(Of LineItemModel)
        Dim OriginalInvoiceRecord As Integer
        Dim RealTransID As Integer

        ' Create and post a new sales tax transaction  
        'This routine computes the tax for the list of un-taxed transactions and then 
        'updates the original sales order with the correct tax amount.

        'This routine processes one transaction at a time.

        ' Routine updates the original Sales order document.
        '----------------------------------------------------------------


        'Make sure there is at least one transaction
        If gblTransactions.Count = 0 Then
            ComputeTaxes = "No transaction selected"
        Else

        SourceSoftware = New AccountingSoftwareRoutines
        TransactionPosted = False
        FetchSuccess = 0
        FetchFailure = 0
        TransactionsUpdated = 0
        RetString = ""
        ObtainTax = False
        ReadXMLShipOptions()

        gblStatusText = "Compute Taxes:"

        ' The ByRef list is emptied and then refilled only with server models that came back, so
        ' its indexes need not line up with gblTransactions.
        AvataxTransactions.Clear()
        nt = New List(Of Transaction)
        For j = 0 To gblTransactions.Count - 1
            'Create a new model for creating the transaction
            AddDebugLine("Prepare transaction " & (j + 1) & " of " & gblTransactions.Count)
            rt = gblTransactions.Item(j)

                With rt
                    If .MyStatus <> "Removed" Then
                    ToPost = New CreateTransactionModel

                    'Set physical addresses in the AvaTax model
                    RealTransID = .NRecord
                    'For a Sage50 Sales Invoice get the ship to address from the Sage50 database
                    RetrievedAddress = New AddressesModel
                    MyShipToAddress = New AddressLocationInfo
                    ' With verification on, the ship-to address is resolved by the service and
                    ' replaced by its first candidate. Inside the With block, .city, .region and
                    ' .postalCode still refer to the unverified address from the accounting
                    ' records.
                    If gblAlwaysVerifyAddresses Then
                        With SourceSoftware.GetShipToAddress(RealTransID)
                            MyShipToAddress = ValidateAddress(SourceSoftware.GetShipToAddress(RealTransID))
                            If MyShipToAddress Is Nothing Then
                                'Address not resolved
                                If Not (.city Is Nothing Or .region Is Nothing Or .postalCode Is Nothing) Then
                                    MsgBox("Ship To Address is not valid. An empty Ship To Address will be sent to the Avatax service.")
                                End If
                            End If
                        End With
                    Else
                        MyShipToAddress = SourceSoftware.GetShipToAddress(RealTransID)
                    End If

                    'See if address is still blank - if so don't use it
                    If MyShipToAddress IsNot Nothing Then
                        With MyShipToAddress
                            ' In VB, a string compared with Nothing is also equal when empty. An
                            ' address whose four fields are all empty or missing therefore counts
                            ' as blank, even if, for example, line2 is filled.
                            If .line1 = Nothing And .city = Nothing And .region = Nothing And .postalCode = Nothing Then
                                MsgBox("Ship to Address is not valid.  An empty Ship To Address will be sent to the Avatax service: code 2")
                                MyShipToAddress = Nothing
                            End If
                        End With
                    End If

                    MyShipFromAddress = SourceSoftware.GetShipFromAddress()
                    ' Without a usable ship-to, the ship-from location is sent as a single
                    ' location, so tax is figured at the origin; otherwise both ends are sent.
                    If MyShipToAddress Is Nothing Then
                        RetrievedAddress.singleLocation = MyShipFromAddress
                    Else
                        RetrievedAddress.shipTo = MyShipToAddress
                        RetrievedAddress.shipFrom = SourceSoftware.GetShipFromAddress()
                    End If
                    ToPost.addresses = RetrievedAddress

                    LineData = SourceSoftware.GetTransactionLines(RealTransID)

                    If LineData IsNot Nothing Then
                        ToPost.lines = LineData
                    End If

                    ToPost.lines = LineData

                    ' The original-invoice record number comes from the lines' ref1, and the last
                    ' non-empty value wins: ref1 values "", "42", "" give 42. A result of 0 means
                    ' no line named one.
                    OriginalInvoiceRecord = 0
                    If LineData IsNot Nothing Then
                        For Each LData In LineData
                            If LData.ref1 <> "" Then OriginalInvoiceRecord = CInt(LData.ref1)
                        Next
                    End If

                    'Build the DocumentModel for sending to Avatax
                    AddDebugLine("    Build transaction model starting")
                    With ToPost
                    ' Example: customer "C1", reference "1001" and record 57 of type Sales Invoice
                    ' give code "C1:1001" and reference code "57:C1:Sales Invoice".
                    .code = rt.CustomerID & ":" & rt.Reference
                    .companyCode = gblSage50CompanyCode
                    .referenceCode = rt.NRecord & ":" & rt.CustomerID & ":" & rt.MyType

                        Select Case rt.MyType
                            'If it is an SCM get the original invoice date 
                            Case "Sales Credit Memo"
                                ' The tax date is overridden only when a line named an original
                                ' record. The return is then taxed as of that record's date, while
                                ' .date below stays the memo's own date.
                                If OriginalInvoiceRecord <> 0 Then
                                    'If this is a credit memo, set its taxDate to the invoice date of the original sale
                                    Dim o As New TaxOverrideModel
                                    Dim od As DateTime
                                    od = SourceSoftware.GetTrxDate(OriginalInvoiceRecord)
                                    o.taxDate = od
                                    o.type = TaxOverrideType.TaxDate
                                    o.reason = "Sales Credit Memo"
                                    .taxOverride = o
                                End If
                        End Select
                        'Set the default invoice date
                    .date = Convert.ToDateTime(rt.TrxDate)
                        'Set DocumentType for the transaction
                        Select Case rt.MyType
                        ' Invoice-like entries become SalesInvoice unless they are Unposted.
                        ' Unposted ones are sent as SalesOrder, which the service computes without
                        ' keeping a recorded document.
                        Case "Sales Invoice", "Sales from Proposal", "Receipt"
                            If rt.MyStatus <> "Unposted" Then
                                .type = DocumentType.SalesInvoice
                            Else
                                .type = DocumentType.SalesOrder
                            End If
                        Case "Sales Credit Memo"
                            ' A "Sales Credit Memo" maps to an AvaTax ReturnInvoice.
                            .type = DocumentType.ReturnInvoice
                        Case Else
                            ' Other transactions have no monetary consequence yet and map to AvaTax "SalesOrder".
                            .type = DocumentType.SalesOrder
                    End Select


                    .discount = 0
                    .exemptionNo = rt.ExemptionNo

                    .customerCode = rt.CustomerID
                    .entityUseCode = ""


                    ' This looks up the entity use code that Avatax recognizes for this specific customer.
                    ' Query the global variable array, gblCustomers.
                    If gblNumberOfCustomerRecords > 0 Then
                        ' Linear scan of the cached customer table; the first matching CustomerID
                        ' supplies the usage code. With no match, customerUsageType stays unset
                        ' while entityUseCode is sent empty.
                        For i = 0 To gblNumberOfCustomerRecords - 1
                            If rt.CustomerID = gblCustomers(i).CustomerID Then
                                .customerUsageType = gblCustomers(i).EntityUseCode
                                Exit For
                            End If
                        Next
                    End If
                    .salespersonCode = rt.SalesRepID
                    .purchaseOrderNo = rt.CustomerPO

                        ' Only entries already marked Committed ask the server to commit. The same
                        ' flag decides below whether the entry is recomputed at all.
                        If rt.MyStatus = "Committed" Then
                            TransactionPosted = True
                        Else
                            TransactionPosted = False
                        End If
                        .commit = TransactionPosted

                    End With
                    oTransaction = New TransactionModel

                    AddDebugLine("    Request transaction info from AvaTax server")
                    ' Committed entries are only read back by RestID. They count as neither
                    ' success nor failure and are never written back.
                    If TransactionPosted = True Then
                        ' An already posted transaction can't be reposted.
                        Try
                            oTransaction = gblLocalClient.GetTransactionById(.RestID, Nothing)
                        Catch ex As Exception
                            AddDebugLine("Get Transaction info failed for Transaction " & ToPost.code & ": " & ex.Message)
                        End Try
                    Else
                        'Compute the tax and get the resulting SalesInvoice
                        gblTotalOriginalTax = .Tax
                        ' The tax held before recomputing is kept in gblTotalOriginalTax for the
                        ' comparison after the call. A New entry whose server status is already
                        ' Posted or Saved adopts that status and is no longer treated as new.
                        Select Case .MyStatus
                            Case "New"
                                Select Case .RestStatus
                                    Case "Posted", "Saved"
                                        .MyStatus = .RestStatus
                                End Select
                            Case Else
                        End Select
                        ' When the server status is neither Saved nor Posted and the entry is not
                        ' New, Calculate only or Unposted, the existing server document is fetched
                        ' and uncommitted before the recalculation is sent.
                        Select Case .RestStatus
                            Case "Saved", "Posted"
                            Case Else
                                Select Case .MyStatus
                                    Case "New"
                                    Case "Calculate only"
                                    Case "Unposted"
                                    Case Else
                                        Try
                                            Dim UncommittedTransaction As TransactionModel = gblLocalClient.GetTransactionById(.RestID, Nothing)
                                            If UncommittedTransaction IsNot Nothing Then
                                                UncommittedTransaction = gblLocalClient.UncommitTransaction(gblSage50CompanyCode, UncommittedTransaction.code, UncommittedTransaction.type.Value)
                                            End If
                                        Catch ex As Exception
                                            AddDebugLine("Uncommit failed for Transaction " & ToPost.code & ": " & ex.Message)
                                        End Try
                                End Select
                        End Select
                        'Calculate tax for new

                        Try
                            ' Cancelled entries are not sent. ObtainTax routes them to the
                            ' read-back path below, like a failure, but without counting one.
                            If .MyStatus = "Cancelled" Then
                                ObtainTax = True
                            Else
                                'Save and/or commit the transaction to the server
                                AddDebugLine("Send transaction to Avatax server")
                                ' A Nothing result counts as neither success nor failure, but it
                                ' still triggers the read-back below.
                                oTransaction = gblLocalClient.CreateTransaction(Nothing, ToPost)
                                If oTransaction Is Nothing Then
                                    ObtainTax = True
                                    AddDebugLine("Avalara Server returned empty result")
                                Else
                                    ObtainTax = False
                                    AddDebugLine("Avalara Server returned tax info")

                                End If
                            End If
                        Catch ex As AvaTaxError
                            FetchFailure = FetchFailure + 1
                            ObtainTax = True

                            AddDebugLine("CreateTransaction error: " & ex.Message)
                            gblLocalEventLog.WriteEntry("CreateTransaction error: " & ex.Message, EventLogEntryType.Error)
                            ShowAvataxError("Compute Tax", ex)

                        Catch ex As Exception
                            ' Non-AvaTax exceptions show a message but, unlike the AvaTax branch
                            ' above, do not raise FetchFailure.
                            AddDebugLine("GetTax failed for Transaction " & ToPost.code)
                            MsgBox("GetTax failed for Transaction " & ToPost.code & vbNewLine & ex.Message)
                            ObtainTax = True

                        End Try
                        If ObtainTax = True Then
                            ' After a failed or skipped call, the saved server document is fetched
                            ' by RestID so the caller still receives its totals. A RestID of 0
                            ' means there is nothing to fetch, and oTransaction keeps whatever it
                            ' already held, as it does when the fetch fails too.
                            If rt.RestID <> 0 Then
                                'Retrieve the existing Avalara transaction in order to get the total tax
                                AddDebugLine("After error get Transaction info from Avatax Server")
                                Try
                                    oTransaction = gblLocalClient.GetTransactionById(rt.RestID, Nothing)
                                Catch ex As Exception
                                    AddDebugLine("Get Transaction info failed for Transaction " & ToPost.code & ": " & ex.Message)
                                End Try
                            End If
                        Else
                            FetchSuccess = FetchSuccess + 1
                            Dim UpdatingOriginalInvoice As Boolean = False
                            Dim RetrievedTaxFormType As String
                            Dim OldAmount As Double = rt.Amount
                            ' The document is written back when either the gross amount or the tax
                            ' differs. For example, a stored amount of 107 against a server total
                            ' of 100 + 8 = 108 triggers it even if the tax itself is unchanged.
                            If OldAmount <> (oTransaction.totalAmount + oTransaction.totalTax) Then
                                UpdatingOriginalInvoice = True
                            End If
                            'This was a successful call - get the resulting tax
                            If gblTotalOriginalTax <> oTransaction.totalTax Then
                                UpdatingOriginalInvoice = True
                            End If
                                'Update our original transaction list
                                rt.Amount = oTransaction.totalAmount + oTransaction.totalTax
                                rt.Tax = oTransaction.totalTax
                                gblStatusText = gblStatusText & " " & oTransaction.totalTax
                                rt.RestStatus = CInt(oTransaction.status)

                                RetrievedTaxFormType = .MyType
                                rt.MyType = RetrievedTaxFormType
                                ' Invoice-type entries that are not Unposted become Saved. Quotes,
                                ' proposals, sales orders and any Unposted entry become Tax
                                ' Computed, and other types keep their current status. Because of
                                ' this test order, an Unposted invoice fails the first test and
                                ' falls through to Tax Computed.
                                If (RetrievedTaxFormType = "Sales Invoice" Or RetrievedTaxFormType = "Sales from Proposal" Or RetrievedTaxFormType = "Sales Credit Memo" Or RetrievedTaxFormType = "Receipt") And rt.MyStatus <> "Unposted" Then
                                    rt.MyStatus = "Saved"
                                ElseIf RetrievedTaxFormType = "Proposal" Or RetrievedTaxFormType = "Quote" Or RetrievedTaxFormType = "Sales Order" Or rt.MyStatus = "Unposted" Then
                                    rt.MyStatus = "Tax Computed"
                                Else
                                    rt.MyStatus = .MyStatus
                                End If

                                ' RestID links the entry to the server document, so later commit,
                                ' refresh and read-back calls can fetch it by id.
                                rt.RestID = oTransaction.id
                                rt.RestStatus = oTransaction.status.ToString
                                rt.Amount = oTransaction.totalAmount + oTransaction.totalTax

                                rt.Tax = oTransaction.totalTax


                                'Update the TotalTax variable with the value read from the server                      

                                gblTotalTax = oTransaction.totalTaxCalculated
                                rt.NRecord = .NRecord

                                ' The write-back call takes no arguments, so the entry is placed
                                ' in gblSelectedTransaction just before it. TransactionsUpdated
                                ' counts each write-back.
                                If UpdatingOriginalInvoice = True Then
                                    gblSelectedTransaction = rt
                                    TransactionsUpdated = TransactionsUpdated + 1
                                    AddDebugLine("Update transaction in Sage 50 database")
                                    SourceSoftware.UpdateSage50Tax()
                                    AddDebugLine("Sage 50 transaction updated")
                                End If
                        End If
                    End If
                    If oTransaction IsNot Nothing Then AvataxTransactions.Add(oTransaction)
                    nt.Add(rt)
                    End If

                End With

                AddDebugLine("Transaction " & (j + 1) & " completed")

            Next

        ' The rebuilt list replaces the global one, leaving out Removed entries and keeping the
        ' updated objects.
        gblTransactions = nt

        RetString = FetchSuccess & " AvaTax transactions processed successfully."
        If FetchFailure <> 0 Then RetString = RetString & "  " & FetchFailure & " AvaTax transactions failed."
        RetString = RetString & "  " & TransactionsUpdated & " Sage50 transactions updated."
        GC.Collect()
        Return RetString
        End If
    End Function

    '-------------------------------------------------------------------------------------------------------------------

    Friend Function DeleteTransaction(ByVal TransactionCode As String) As Boolean
        ' Voids the server document with the given code in gblSage50CompanyCode; DocumentType.Any
        ' lets the code match whatever type the document has. Returns True only when the call
        ' returns a result without throwing, and every failure shows a message and returns False.
        ' Development mode records the reason as deleted rather than voided.
        Dim model As New VoidTransactionModel
        If gblDevelopmentMode Then
            model.code = VoidReasonCode.DocDeleted
        Else
            model.code = VoidReasonCode.DocVoided
        End If
        Try
            ' The call is called to void the transaction.  
            ' Void/cancel, must take care.
            ' cannot be undone.
            Dim obj = gblLocalClient.VoidTransaction(gblSage50CompanyCode, TransactionCode, DocumentType.Any, model)
            If obj Is Nothing Then
                Return False
            End If
        Catch ex As AvaTaxError
            ShowAvataxError("Delete Transaction", ex)
            Return False
        Catch ex As Exception
            MsgBox("DeleteTransaction error: " & ex.Message)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Commits invoice, credit memo, receipt and sales-from-proposal entries on the server and
    ''' returns counts of successes and failures. Unlike ComputeTaxes, it adds one model per entry
    ''' to AvataxTransactions, so indexes match gblTransactions. Cancelled entries and other types
    ''' get an empty model, and a lookup that returns Nothing adds Nothing. gblTransactions itself
    ''' is not changed.
    ''' </summary>
    Friend Function CommitTaxes(ByRef AvataxTransactions As List(Of TransactionModel)) As String
        'Commit the tax by making a call to the CommitTransaction API

        Dim CommittedTransactions As Integer = 0
        Dim CommitFailures As Integer = 0

        AvataxTransactions.Clear()

        For t = 0 To gblTransactions.Count - 1
            Dim oTransaction As New TransactionModel

            ' Already committed entries are only read back, without counting, and jump to the
            ' shared add at SkipCommit.
            If gblTransactions.Item(t).MyStatus = "Committed" Then
                oTransaction = gblLocalClient.GetTransactionById(gblTransactions(t).RestID, Nothing)
                GoTo SkipCommit
            End If

            With gblTransactions(t)
                Select Case .MyType
                    Case "Sales Invoice", "Sales Credit Memo", "Receipt", "Sales from Proposal"
                        Dim tModel As New CommitTransactionModel
                        tModel.commit = True
                        Try
                            ' Cancelled entries leave the Try through GoTo, so the empty model is
                            ' added and nothing is counted.
                            If .MyStatus = "Cancelled" Then GoTo SkipCommit
                            Dim EncodedReference As String = EncodedString(.CustomerID & ":" & .Reference)
                            ' Retrieve the taxform in order to get the model to commit taxform by code.
                            oTransaction = gblLocalClient.GetTransactionById(.RestID, Nothing)
                            ' The document is fetched first because the commit call needs the
                            ' server's own code and document type.
                            If oTransaction Is Nothing Then
                                CommitFailures = CommitFailures + 1
                            Else
                                oTransaction = gblLocalClient.CommitTransaction(gblSage50CompanyCode, oTransaction.code, oTransaction.type.Value, tModel)
                                If oTransaction Is Nothing Then
                                    CommitFailures = CommitFailures + 1
                                Else
                                    CommittedTransactions = CommittedTransactions + 1
                                End If
                            End If
                        Catch ex As AvaTaxError
                            ' ShowAvataxError is used only when the exception carries a structured
                            ' server error; otherwise the plain message is shown. In both cases
                            ' one failure is counted.
                            If ex.error IsNot Nothing Then
                                ShowAvataxError("Commit Tax", ex)
                            Else
                                MsgBox("AvaTax Commit Taxes error: " & vbNewLine & ex.Message)
                            End If
                            CommitFailures = CommitFailures + 1
                        End Try
                End Select
            End With
SkipCommit:
            AvataxTransactions.Add(oTransaction)
        Next

        Dim ReturnMessage As String
        ReturnMessage = CommittedTransactions & " AvaTax transactions committed successfully."
        If CommitFailures <> 0 Then ReturnMessage = ReturnMessage & "  " & CommitFailures & " AvaTax transactions failed to commit."
        Return ReturnMessage
    End Function

    ''' <summary>
    ''' Runs only when security data is set. It stores the numeric ID of the first listed company
    ''' whose code exactly matches gblSage50CompanyCode. With no match or a failed query,
    ''' gblSage50CompanyID keeps its previous value.
    ''' </summary>
    Friend Sub GetCompanyID()
        'Retrieve the Avatax internal ID for the company based on the company code
        If SecurityDataSpecified() Then
            Dim companies As FetchResult(Of CompanyModel) = Nothing
            Try
                companies = gblLocalClient.QueryCompanies(Nothing, Nothing, Nothing, Nothing, "companyCode ASC")
            Catch ex As Exception
                MsgBox("GetCompanyID error: " & ex.Message)
            End Try
            If companies Is Nothing Then
                Exit Sub
            Else
                Dim clist As List(Of CompanyModel)
                clist = companies.value.ToList
                For Each x In clist
                    If x.companyCode = gblSage50CompanyCode Then
                        gblSage50CompanyID = x.id
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Refreshes each entry from the server and rebuilds gblTransactions. Entries without a RestID
    ''' pass through untouched. Entries the server returns Nothing for, or that raise an AvaTax
    ''' error, are reset to New. Entries whose server status is Adjusted are left out, as is an entry
    ''' hitting any other exception, which also shows a message unless gblIgnoreError4 is set.
    ''' </summary>
    Friend Sub UpdateDisplayedTransactions()
        'Get the latest information from the Avatax server
        'Update the list of transactions on the Form
        Dim nt As New List(Of Transaction)

        For Each t In gblTransactions
            'If no ID, no need to update this transaction
            If t.RestID = Nothing Then
                nt.Add(t)
            Else
                Try
                    Dim obj As TransactionModel = gblLocalClient.GetTransactionById(t.RestID, Nothing)
                    If obj Is Nothing Then
                        'Taxes were never applied to this transaction
                        t.MyStatus = "New"
                        nt.Add(t)
                    Else
                        ' MyStatus is overwritten with the server's status name, so local states
                        ' set earlier, such as Unposted, are replaced for entries that have a
                        ' server document.
                        t.RestStatus = obj.status.ToString
                        t.MyStatus = obj.status.ToString
                        If obj.status <> DocumentStatus.Adjusted Then nt.Add(t)
                    End If

                Catch ex As AvaTaxError
                    'Transaction not found on server - should never happen 
                    t.MyStatus = "New"
                    nt.Add(t)
                Catch ex As Exception
                    If gblIgnoreError4 = False Then MsgBox("Update error: " & vbNewLine & ex.Message)
                End Try
            End If
        Next

        gblTransactions = nt

    End Sub

    ''' <summary>
    ''' Returns the first validated candidate as a new AddressLocationInfo, including latitude and
    ''' longitude. It returns Nothing on any error, an empty result or no candidates, and
    ''' ComputeTaxes treats Nothing as an unusable ship-to.
    ''' </summary>
    Private Function ValidateAddress(ByVal OriginalAddress As AddressLocationInfo) As AddressLocationInfo
        Dim mFetchResult As New AddressResolutionModel
        Dim VAddress As ValidatedAddressInfo
        Dim mAddress As AddressLocationInfo

        Try
            With OriginalAddress
                ' TextCase.Mixed asks for the resolved address in mixed case rather than upper
                ' case.
                mFetchResult = gblLocalClient.ResolveAddress(.line1, .line2, .line3, .city, .region, .postalCode, .country, TextCase.Mixed)
            End With
        Catch ex As AvaTaxError
            ShowAvataxError("Validate Address", ex)
            Return Nothing
        Catch ex As Exception
            MsgBox("ResolveAddress failed" & vbNewLine & ex.Message)
            Return Nothing
        End Try
        If mFetchResult Is Nothing Then
            'No address can be resolved 
            Return Nothing
        ElseIf mFetchResult.validatedAddresses.Count = 0 Then
            Return Nothing
        Else
            ' Only the first candidate is used; any further candidates are ignored.
            VAddress = mFetchResult.validatedAddresses.Item(0)
            mAddress = New AddressLocationInfo
            mAddress.line1 = VAddress.line1
            mAddress.line2 = VAddress.line2
            mAddress.line3 = VAddress.line3
            mAddress.city = VAddress.city
            mAddress.region = VAddress.region
            mAddress.postalCode = VAddress.postalCode
            mAddress.country = VAddress.country
            mAddress.latitude = VAddress.latitude
            mAddress.longitude = VAddress.longitude
            Return mAddress
        End If
    End Function


End Module
