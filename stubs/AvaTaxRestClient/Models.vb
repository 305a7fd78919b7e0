' Stand-in for the tax service's REST client library (namespace Avalara.AvaTax.RestClient): the
' request and result models, with only the members that the add-on's routines use.

Public Enum AvaTaxEnvironment
    Sandbox
    Production
End Enum

Public Enum DocumentType
    SalesOrder
    SalesInvoice
    ''' <summary>
    ''' ReturnInvoice is 2 here, while in the real library it is 5, with the purchase and return
    ''' order types between, which this stub leaves out.
    ''' </summary>
    ReturnInvoice
    Any = -1
End Enum

Public Enum DocumentStatus
    Saved = 1
    Posted = 2
    Committed = 3
    Cancelled = 4
    Adjusted = 5
End Enum

Public Enum TaxOverrideType
    TaxDate
End Enum

Public Enum VoidReasonCode
    DocVoided
    DocDeleted
End Enum

Public Enum TextCase
    Mixed
End Enum

Public Class PingResultModel
End Class

Public Class CompanyModel
    Public Property id As Integer
    Public Property companyCode As String
End Class

Public Class FetchResult(Of T)
    Public Property value As List(Of T)
End Class

Public Class AddressLocationInfo
    Public Property line1 As String
    Public Property line2 As String
    Public Property line3 As String
    Public Property city As String
    Public Property region As String
    Public Property postalCode As String
    Public Property country As String
    Public Property latitude As Decimal?
    Public Property longitude As Decimal?
End Class

Public Class ValidatedAddressInfo
    Inherits AddressLocationInfo
End Class

Public Class AddressResolutionModel
    Public Property validatedAddresses As New List(Of ValidatedAddressInfo)
End Class

Public Class AddressesModel
    Public Property singleLocation As AddressLocationInfo
    Public Property shipFrom As AddressLocationInfo
    Public Property shipTo As AddressLocationInfo
End Class

Public Class LineItemModel
    Public Property number As String
    Public Property quantity As Decimal?
    Public Property amount As Decimal
    Public Property taxCode As String
    Public Property itemCode As String
    Public Property description As String
    Public Property ref1 As String
End Class

Public Class TaxOverrideModel
    Public Property type As TaxOverrideType?
    Public Property taxDate As DateTime?
    Public Property reason As String
End Class

Public Class CreateTransactionModel
    Public Property code As String
    Public Property lines As List(Of LineItemModel)
    Public Property type As DocumentType?
    Public Property companyCode As String
    Public Property [date] As DateTime
    Public Property salespersonCode As String
    Public Property customerCode As String
    Public Property customerUsageType As String
    Public Property entityUseCode As String
    Public Property discount As Decimal?
    Public Property purchaseOrderNo As String
    Public Property exemptionNo As String
    Public Property addresses As AddressesModel
    Public Property referenceCode As String
    Public Property commit As Boolean?
    Public Property taxOverride As TaxOverrideModel
End Class

Public Class TransactionModel
    Public Property id As Long
    Public Property code As String
    Public Property type As DocumentType?
    Public Property status As DocumentStatus?
    Public Property totalAmount As Decimal?
    Public Property totalTax As Decimal?
    Public Property totalTaxCalculated As Decimal?
End Class

Public Class CommitTransactionModel
    Public Property commit As Boolean?
End Class

Public Class VoidTransactionModel
    Public Property code As VoidReasonCode?
End Class

''' <summary>What the service says went wrong: a short code and a message.</summary>
Public Class ErrorInfo
    Public Property code As String
    Public Property message As String
End Class

Public Class AvaTaxError
    Inherits Exception

    ''' <summary>
    ''' Here error holds the ErrorInfo itself, while in the real library AvaTaxError.error is an
    ''' ErrorResult whose own error member holds the code and message.
    ''' </summary>
    Public Property [error] As ErrorInfo

    Public Sub New(code As String, message As String)
        MyBase.New(message)
        [error] = New ErrorInfo With {.code = code, .message = message}
    End Sub
End Class
