' Holds the add-on's shared state and small helpers in one module: connection and security
' settings for the AvaTax client, the selected company, lookup arrays of tax codes, customers and
' transactions, and the structures that describe them. Forms and routines read and write these
' Friend fields directly, so the values set while loading settings or choosing a company are what
' later calls such as SecurityDataSpecified and GetDateRange work from. Other helpers turn a
' stored range name into start and end dates, read the accounting program's version file into a
' number and a flavor label, bump the trailing digits of a document number, percent-escape text
' and show errors in message boxes or a dialog.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text
Imports Avalara.AvaTax.RestClient

''' <summary>
''' Module members are shared across the project without qualification, so every form and routine
''' reads and writes the same single copy of each field below.
''' </summary>
Module Global1
    Public gblEventLogName As String = "AvaTaxEventLog"
    Public gblLocalEventLog As New EventLog(gblEventLogName, ".", My.Application.Info.Title)
    Friend gblApplicationName As String = My.Application.Info.Title
    Friend gblDevelopmentMode As Boolean = False

    ''' <summary>
    ''' Win32 fills a RECT as left, top, right, bottom, and marshalling it into a
    ''' System.Drawing.Rectangle puts those four integers into X, Y, Width and Height in that order,
    ''' so Width and Height here hold the right and bottom screen coordinates, not sizes.
    ''' </summary>
    <DllImport("user32", EntryPoint:="GetWindowRect")>
    Public Function GetWindowRect(ByVal hwnd As IntPtr, ByRef lpRect As Rectangle) As IntPtr
    End Function

    Public Structure CompanyInfo
        Dim CompanyPath As String
        Dim CompanyName As String
        Dim CompanyCode As String
        Dim CompanyVersion As String
        Dim Selected As Boolean
        Dim LastTimestamp As Date
    End Structure

    Public Structure TaxCode
        Dim ID As String
        Dim Description As String
    End Structure

    Public Structure ItemTaxCode
        Dim ItemID As String
        Dim TaxCode As String
    End Structure

    Public Structure ShipOption
        Dim ShipMethod As String
        Dim TaxCode As String
    End Structure

    Structure Transaction
        Dim MyType As String 'Invoice, Credit Card, Cash Sale, Sales Order, Estimate
        Dim TrxDate As String
        Dim Reference As String
        Dim CustomerName As String
        Dim Amount As Double
        Dim Tax As Double
        Dim MyStatus As String 'Posted, ToBePrinted, ToBeEmailed
        Dim CustomerPO As String
        Dim CustomerIndex As Integer
        Dim RestStatus As String
        'Arrays are 1-based. Records use an index of 0 for boolean that indicates not set.
        Dim NRecord As Integer 'Index to transaction array
        Dim DocType As String 'AvataxTransactionType
        Dim RestID As Long '32 bit, and negative avatax internal ID, makes ID of zero allowable for "not set"
        Dim ExemptionNo As String
        Dim CustomerID As String
        Dim SalesRepID As String '2011-01-14 Moved here from transactions
    End Structure

    Public Structure AddressRecord
        Dim Name As String
        Dim AddressLine1 As String
        Dim AddressLine2 As String
        Dim City As String
        Dim State As String
        Dim Zipcode As String
        Dim Country As String
        Dim TaxCode As String
    End Structure

    Friend gblPluginVersion As String = My.Application.Info.Version.ToString
    Friend gblClient As AvaTaxClient
    Friend gblLocalClient As LocalClient

    Friend PTVersion As Double

    Friend gblSelectCompanyCancelled As Boolean
    Friend gblCompanyName As String
    Friend gblCompanyPath As String
    Friend gblCompanyVersion As String
    Friend gblAvaTaxTaxCodes() As TaxCode 'Retrieved from AvaTax
    Friend gblCustomTaxCodes() As TaxCode 'Retrieved for us in Peachtree company database
    Friend gblItemTaxCodes() As ItemTaxCode 'Retrieved for us in Peachtree company database

    Public Structure Customers
        Dim CustomerID As String
        Dim EntityUseCode As String
        Dim CodeDescription As String
    End Structure

    Friend gblCustomers() As Customers
    Friend osAddressAddr1 As Short
    Friend gblDebugEnabled As Boolean
    ''' <summary>
    ''' Millisecond count from DateTime.UtcNow ticks divided by TicksPerMillisecond; AddDebugLine
    ''' subtracts it from the same measure, so it must be set in those units before debugging
    ''' starts.
    ''' </summary>
    Friend gblDebugStartTime As Long
    Friend gblDebugMessage As String

    Friend gblSage50CompanyPath As String = ""
    Friend gblSage50CompanyName As String = ""
    Friend gblSage50CompanyVersion As String = ""
    Friend gblSage50CompanyCode As String = ""
    Friend gblSage50CompanyID As Integer = 0
    Friend gblSage50LastTimestamp As Date = New DateTime(1940, 1, 1)

    Friend gblAvalaraEnvironment As String = ""
    Friend gblAvalaraSecurityMethod As String = "AccountKey"
    Friend gblAvalaraURL As String = ""
    Friend gblAvalaraAccount As String = ""
    Friend gblAvalaraKey As String = ""
    Friend gblAvalaraUsername As String = ""
    Friend gblAvalaraPassword As String = ""
    Friend gblDisableWarningMessages As Boolean = False
    Friend gblEventLogging As Boolean = False
    Friend gblAutoUpdate As Boolean = False
    Friend gblAlwaysVerifyAddresses As Boolean = False
    Friend gblDefaultTransactionDateRange As String = ""
    Friend gblEnableDebugging As Boolean = False
    Friend gblShowAutoUpdateResults As String = ""

    ''' <summary>
    ''' Appends the message and the milliseconds since gblDebugStartTime to one growing
    ''' gblDebugMessage, each entry on a new line; nothing is recorded while gblDebugEnabled is
    ''' False. For example, a start of 1000 and a current count of 1250 adds "Loaded at 250 MS.".
    ''' </summary>
    Friend Sub AddDebugLine(ByVal Message As String)
        Dim Elapsed As Long
        If gblDebugEnabled Then
            Elapsed = DateTime.UtcNow.Ticks \ TimeSpan.TicksPerMillisecond - gblDebugStartTime
            gblDebugMessage = gblDebugMessage & vbCrLf & Message & " at " & Elapsed & " MS."
        End If
    End Sub

    ''' <summary>
    ''' Only classes 0, 5, 6 and 7 get the goods code and only class 4 gets the standard code; every
    ''' other value, including 1, 2, 3 and anything out of range, falls to the tangible personal
    ''' property code.
    ''' </summary>
    Friend Function DefaultTaxCodeForItemClass(ByVal ItemClass As Short) As String
        If ItemClass = 0 Then 'Stocked Inventory Item
            DefaultTaxCodeForItemClass = "O0000000" 'Goods
        ElseIf ItemClass = 4 Then 'Service
            DefaultTaxCodeForItemClass = "S0000000" 'Standard sales tax
        ElseIf ItemClass = 5 Or ItemClass = 6 Or ItemClass = 7 Then 'Other charge, non-stock, assembly
            DefaultTaxCodeForItemClass = "O0000000" 'Goods
        Else
            DefaultTaxCodeForItemClass = "P0000000" 'Tangible personal property
        End If
    End Function

    ''' <summary>
    ''' Shows the text only while warning messages are enabled, so callers cannot rely on the user
    ''' having seen it.
    ''' </summary>
    Friend Sub WarningMsgBox(ByVal Text As String)
        If Not gblDisableWarningMessages Then
            MsgBox(Text)
        End If
    End Sub

    ''' <summary>
    ''' Writes the text to a fixed file in the program's folder, replacing any earlier copy, then
    ''' opens it through the shell with the default program for .txt files.
    ''' </summary>
    Friend Sub DisplayText(ByVal myText As String)
        Dim FileName As String = My.Application.Info.DirectoryPath & "\NotepadText.txt"
        If System.IO.File.Exists(FileName) Then
            System.IO.File.Delete(FileName)
        End If
        Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(FileName)
        sw.Write(myText)
        sw.Close()
        Process.Start(FileName)
    End Sub

    ''' <summary>
    ''' Returns the add-on's folder under the user's roaming application data, creating it on first
    ''' use; the path has no trailing backslash, so callers add one before a file name.
    ''' </summary>
    Friend Function GetAppPath() As String
        Dim AppPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        AppPath = AppPath & "\AvataxForSage50"
        If Not My.Computer.FileSystem.DirectoryExists(AppPath) Then
            My.Computer.FileSystem.CreateDirectory(AppPath)
        End If
        Return AppPath
    End Function

    ''' <summary>
    ''' Fills gblShipOptions, at most its ten slots, from ShipOptions.xml in the add-on's folder,
    ''' whose ShipOption elements hold ShipMethod and TaxCode. Without the file every slot is empty.
    ''' </summary>
    Friend Sub ReadXMLShipOptions()
        Dim FileName As String = GetAppPath() & "\ShipOptions.xml"
        ReDim gblShipOptions(9)
        If Not System.IO.File.Exists(FileName) Then Exit Sub
        Try
            Dim Slot As Integer = 0
            For Each Element In System.Xml.Linq.XDocument.Parse(System.IO.File.ReadAllText(FileName)).Root.<ShipOption>.Take(10)
                gblShipOptions(Slot).ShipMethod = Element.<ShipMethod>.Value
                gblShipOptions(Slot).TaxCode = Element.<TaxCode>.Value
                Slot = Slot + 1
            Next
        Catch ex As Exception
            MsgBox("Error reading ShipOptions.xml at " & FileName & vbCrLf & ex.Message)
        End Try
    End Sub

    Friend gblStatusText As String = ""
    Friend gblNumberOfItemTaxCodeRecords As Integer = 0
    Friend gblNumberOfCustomerRecords As Integer = 0
    Friend gblSelectedCustomer As Integer = 0
    Friend gblReturnAddressInUppercase As Boolean = False
    Friend gblAvaTaxRequestTimeout As Short = 0
    Friend gblSelectedItemTaxCode As String = ""
    Friend gblNumberOfCustomTaxCodeRecords As Integer = 0
    Friend gblNumberOfAvaTaxTaxCodeRecords As Integer = 0
    Friend gblIgnoreError4 As Boolean = False

    Friend gblTransactions As New List(Of Transaction)
    Friend gblNTransactions As Integer = 0
    Friend gblCompanyLookup() As CompanyInfo
    Friend gblNumberOfCompanyLookupRecords As Integer = 0
    Friend gblFormResponse As String = "" ' Initialize to cancel
    Friend gblSelectedTransaction As Transaction
    Friend gblCompanySelectedIndex As Integer = 0
    Friend gblTotalTax As Double = 0.0
    Friend gblTotalOriginalTax As Double = 0.0
    Friend gblTotalAmount As Double = 0.0
    ''' <summary>
    ''' Ten slots, indexes 0 through 9, since a VB array bound gives the upper index.
    ''' </summary>
    Friend gblShipOptions(9) As ShipOption
    Friend gblSelectedShipOption As Integer = 0
    Friend gblErrorMessage As String = ""
    Friend gblSpecialName As String = "a0o0b0000058OZ5AAM"


    ''' <summary>
    ''' Text column for the older DataGrid control that paints each cell with the alignment chosen
    ''' through DataAlignment and edits it in an uppercase text box with the same alignment.
    ''' </summary>
    Friend Class HeaderAndDataAlignColumn
        Inherits DataGridTextBoxColumn

        Private mTxtAlign As HorizontalAlignment = HorizontalAlignment.Left
        Private ReadOnly mDrawTxt As StringFormat = New StringFormat()

        ''' <summary>
        ''' Runs the base edit first so the column's TextBox is positioned and filled, then applies
        ''' the alignment and forces typed text to uppercase.
        ''' </summary>
        Protected Overrides Sub Edit(source As CurrencyManager, rowNum As Integer, bounds As Rectangle, [readOnly] As Boolean, instantText As String, cellIsVisible As Boolean)
            MyBase.Edit(source, rowNum, bounds, [readOnly], instantText, cellIsVisible)
            TextBox.TextAlign = mTxtAlign
            TextBox.CharacterCasing = CharacterCasing.Upper
        End Sub

        ''' <summary>
        ''' Paints the cell itself instead of the base drawing: it clears the cell with the back
        ''' brush, formats Decimal values with the column's Format string (a format of 0.00 shows
        ''' 2.5 with two decimals) and uses plain ToString for anything else.
        ''' </summary>
        Protected Overrides Sub Paint(g As Graphics, bounds As Rectangle, source As CurrencyManager, rowNum As Integer, backBrush As Brush, foreBrush As Brush, alignToRight As Boolean)
            g.FillRectangle(backBrush, bounds)
            Dim myText As String
            If TypeOf Me.GetColumnValueAtRow(source, rowNum) Is Decimal Then
                myText = CType(Me.GetColumnValueAtRow(source, rowNum), Decimal).ToString(Me.Format)
            Else
                myText = Me.GetColumnValueAtRow(source, rowNum).ToString()
            End If
            Dim bnd As Rectangle = bounds
            ' Narrows the drawing area by five pixels on the left and right, so text sits 5 px
            ' inside the cell edges.
            bnd.Inflate(-5, 0)
            g.DrawString(myText, TextBox.Font, foreBrush, bnd, mDrawTxt)
        End Sub

        ''' <summary>
        ''' Setting this also maps the alignment onto mDrawTxt, which Paint uses: Center to Center,
        ''' Right to Far, and Left or any other value to Near.
        ''' </summary>
        Friend Property DataAlignment() As HorizontalAlignment
            Get
                Return mTxtAlign
            End Get
            Set(ByVal value As HorizontalAlignment)
                mTxtAlign = value
                If mTxtAlign = HorizontalAlignment.Center Then
                    mDrawTxt.Alignment = StringAlignment.Center
                ElseIf mTxtAlign = HorizontalAlignment.Right Then
                    mDrawTxt.Alignment = StringAlignment.Far
                Else
                    mDrawTxt.Alignment = StringAlignment.Near
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Fills both ByRef dates from the range name saved in gblDefaultTransactionDateRange. The
    ''' open-period choice asks the accounting routines for dates and, if that fails, falls back to
    ''' the current month. Any name not matched below leaves both dates at today.
    ''' </summary>
    Friend Sub GetDateRange(ByRef StartDate As Date, ByRef EndDate As Date)
        Dim AcctSw As New AccountingSoftwareRoutines
        Dim MyText As String = gblDefaultTransactionDateRange
        Dim GotIt As Boolean = False
        If MyText = "Sage50 Open Period" Then 'This one first
            GotIt = AcctSw.GetCurrentDates(StartDate, EndDate)
            If GotIt = False Then MyText = "This Month"
        End If
        If GotIt = False Then
            ' Both dates start at today, so the day- and week-based cases only move StartDate and
            ' those ranges always end today.
            EndDate = Today
            StartDate = Today
            Try
                Select Case MyText
                    Case "All"
                        StartDate = New DateTime(1991, 1, 1)
                        EndDate = New DateTime(2099, 12, 31)
                    Case "This Year"
                        StartDate = DateSerial(EndDate.Year, 1, 1)
                        EndDate = StartDate.AddYears(1).AddDays(-1)
                    Case "Last 6 Months"
                        ' Start is the first of the current month moved back five months and end
                        ' is one day before six months after start, so the range covers the
                        ' current month and the five before it; with today in month 5 it runs from
                        ' the 1st of month 12 of last year to the last day of month 5.
                        StartDate = DateSerial(EndDate.Year, EndDate.Month, 1).AddMonths(-5)
                        EndDate = StartDate.AddMonths(6).AddDays(-1)
                    Case "Last 3 Months"
                        StartDate = DateSerial(EndDate.Year, EndDate.Month, 1).AddMonths(-2)
                        EndDate = StartDate.AddMonths(3).AddDays(-1)
                    Case "Last 2 Months"
                        StartDate = DateSerial(EndDate.Year, EndDate.Month, 1).AddMonths(-1)
                        EndDate = StartDate.AddMonths(2).AddDays(-1)
                    Case "This Month"
                        StartDate = DateSerial(EndDate.Year, EndDate.Month, 1)
                        EndDate = StartDate.AddMonths(1).AddDays(-1)
                    Case "Last 2 Weeks"
                        ' Counts today as one of the days: two weeks back plus one day gives a
                        ' 14-day span ending today, and Last Week likewise gives 7 days.
                        StartDate = EndDate.AddDays(-7 * 2).AddDays(1)
                    Case "Last Week"
                        StartDate = EndDate.AddDays(-7).AddDays(1)
                    Case "Last 30 Days"
                        ' Subtracting one less than the count keeps today inside the range, so
                        ' Last 30 Days starts 29 days ago and Last 2 Days covers yesterday and
                        ' today.
                        StartDate = EndDate.AddDays(-(30 - 1))
                    Case "Last 4 Days"
                        StartDate = EndDate.AddDays(-(4 - 1))
                    Case "Last 3 Days"
                        StartDate = EndDate.AddDays(-(3 - 1))
                    Case "Last 2 Days"
                        StartDate = EndDate.AddDays(-(2 - 1))
                End Select
            Catch ex As Exception
                MsgBox("Error getting date range: " & vbCrLf & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks up the enum value's field by name through reflection and returns the text of its
    ''' Description attribute, or the plain name when the field has none.
    ''' </summary>
    Public Function GetEnumDescription(ByVal EnumConstant As [Enum]) As String
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim aattr() As ComponentModel.DescriptionAttribute =
           DirectCast(fi.GetCustomAttributes(
           GetType(ComponentModel.DescriptionAttribute), False),
           ComponentModel.DescriptionAttribute())

        If aattr.Length > 0 Then
            Return aattr(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function

    ''' <summary>
    ''' Maps the numeric account status to a label; any value outside 0 to 3 gives "Unknown".
    ''' </summary>
    Public Function AccountStatusDescription(ByVal AccountStatusId As Integer) As String
        Select Case AccountStatusId
            Case 0
                Return "Inactive"
            Case 1
                Return "Active"
            Case 2
                Return "Test"
            Case 3
                Return "New"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Friend NotInheritable Class NativeMethods
        <DllImport("kernel32.dll", EntryPoint:="GetLongPathName", SetLastError:=True, CharSet:=CharSet.Auto)>
        Public Shared Function GetLongPathName(<MarshalAs(UnmanagedType.LPWStr)>
                                     ByVal lpszShortPath As String,
                                     <MarshalAs(UnmanagedType.LPWStr)>
                                     ByVal lpszLongPath As StringBuilder,
                                     <MarshalAs(UnmanagedType.U4)>
                                     ByVal cchBuffer As Integer) As Integer
        End Function
    End Class

    ''' <summary>
    ''' Expands a short 8.3-style path to its long form through a 256-character buffer; the API
    ''' returns 0 on failure, which gives an empty string here.
    ''' </summary>
    Friend Function GetLongPath(ByVal ShortPath As String) As String
        Dim sb As New StringBuilder(256)
        Dim r As Integer = NativeMethods.GetLongPathName(ShortPath, sb,
             sb.Capacity)
        ' r is converted to Boolean, so any non-zero return counts as success.
        If r Then
            GetLongPath = sb.ToString
        Else
            GetLongPath = ""
        End If
    End Function

    ''' <summary>
    ''' Adds one to the trailing run of digits and keeps the text in front, so INV0099 becomes
    ''' INV100, since Val drops leading zeros. All-digit text is treated as one number, text ending
    ''' in a non-digit gets "1" appended, and empty text becomes "1".
    ''' </summary>
    Public Function IncrementNumber(ByVal NumberText As String) As String
        'Return increment of text number.
        Dim i, nLength As Integer
        nLength = Len(NumberText)
        If nLength = 0 Then
            IncrementNumber = "1"
            Exit Function
        End If
        ' Scans from the last character back; i ends on the rightmost non-digit, or 0 when every
        ' character is a digit.
        For i = nLength To 1 Step -1
            If Not IsNumeric(Mid(NumberText, i, 1)) Then Exit For
        Next i
        ' With no non-digit found the whole text is a number, so "123" becomes "124" and "007"
        ' becomes "8".
        If i = 0 Then 'Not found
            IncrementNumber = Format(Val(NumberText) + 1)
        ElseIf i = nLength Then 'last character not a number - just add a 1
            IncrementNumber = NumberText & "1"
        Else 'found at least one character
            ' Example: "A12" stops at i = 1, keeps "A" and increments "12" to give "A13".
            IncrementNumber = Left(NumberText, i) & Format(Val(Right(NumberText, (nLength - i))) + 1)
        End If
    End Function

    ''' <summary>
    ''' Shows the error modally and disposes the form once the user closes it.
    ''' </summary>
    Public Sub ShowAvataxError(ByVal Title As String, ByVal Err As AvaTaxError)
        Dim dlg As New frmAvaTaxError(Title, Err)
        dlg.ShowDialog()
        dlg.Dispose()
    End Sub

    Public Sub ShowEventLogError(Title As String, Ex As Exception)
        MsgBox("Error writing to event log at " & Title & vbCrLf & Ex.Message)
    End Sub

    ''' <summary>
    ''' True only when the chosen security method has both of its values filled: username and
    ''' password for UsernamePassword, account and key for AccountKey. Any other method name, or
    ''' either value empty, gives False.
    ''' </summary>
    Public Function SecurityDataSpecified() As Boolean
        Dim tf As Boolean
        If gblAvalaraSecurityMethod = "UsernamePassword" Then
            If gblAvalaraUsername = "" Then
                tf = False
            ElseIf gblAvalaraPassword = "" Then
                tf = False
            Else
                tf = True
            End If
        Else
            If gblAvalaraSecurityMethod <> "AccountKey" Then
                tf = False
            ElseIf gblAvalaraAccount = "" Then
                tf = False
            ElseIf gblAvalaraKey = "" Then
                tf = False
            Else
                tf = True
            End If
        End If
        SecurityDataSpecified = tf
    End Function


    ''' <summary>
    ''' Uses UTF-16 little-endian, two bytes per character with no byte-order mark;
    ''' UnicodeBytesToString decodes the same encoding back.
    ''' </summary>
    Friend Function UnicodeStringToBytes(ByVal Str As String) As Byte()
        Return System.Text.Encoding.Unicode.GetBytes(Str)
    End Function

    Friend Function UnicodeBytesToString(ByVal Bytes As Byte()) As String
        Return System.Text.Encoding.Unicode.GetString(Bytes)
    End Function

    ''' <summary>
    ''' Returns only the numeric version that VersionInfo computes and discards the flavor text.
    ''' </summary>
    Friend Function PeachtreeVersion(ByVal Filename As String) As Double
        Dim Version As Double = 0.0
        Dim Flavor As String = ""

        VersionInfo(Filename, Flavor, Version)
        Return Version
    End Function

    ''' <summary>
    ''' Reads the first line of VERSION.TXT in the given folder, or the file itself when the path
    ''' already ends with that name, turns it into a number and derives a version and a flavor
    ''' label. Values below 9 return early with flavor "Accounting" and no version suffix; later
    ''' ones pick the flavor from the digits after the version part and append the version. When
    ''' the file can't be read, the error is shown and Flavor and Version keep what they held.
    ''' </summary>
    Public Sub VersionInfo(Path As String, ByRef Flavor As String, ByRef Version As Double)
        Dim Line As String = ""
        Dim CompanyID As Integer
        Dim Id As Double
        Dim MyPath As String = Path
        ' Only the check for the file name ignores case; the path is opened as given.
        If MyPath.ToUpper.EndsWith("VERSION.TXT") = False Then MyPath = MyPath & "\VERSION.TXT"
        Try
            Dim fs As New System.IO.StreamReader(MyPath)
            Line = fs.ReadLine
            fs.Close()
        Catch ex As Exception
            MsgBox("Error reading VERSION.TXT at " & MyPath & vbCrLf & ex.Message)
            Exit Sub
        End Try
        ' A leading F is dropped so Val can read the number that follows.
        If Line.StartsWith("F") Then
            Line = Line.Substring(1)
        End If
        Id = Val(Line)
        ' Example: a first line of 8 gives Version 8 minus 4 = 4 and flavor "Accounting", with no
        ' suffix added.
        If Id < 8.6 Then  'V5.2 or before
            Version = Id - 4
            Flavor = "Accounting"
            Exit Sub
        End If
        If Id < 9 Then 'V5.4, V5.5, 5.6
            Version = Id - 3.6
            Flavor = "Accounting"
            Exit Sub
        End If
        'May 2023 version 2024.4
        If Id >= 25 Then '25.3
            ' Numbers from 25 up take the first three characters as the version part and the text
            ' from the fifth character on as the company code; lower numbers take two characters
            ' and the text from the fourth on.
            Version = Val(Line.Substring(0, 3)) - 2 '2024.3
            CompanyID = CInt(Val(Line.Substring(4))) '12
        Else
            ' Example: "20.01" gives Version 20 minus 3 = 17 and company code 1; the next step
            ' turns 17 into 2010, so the flavor ends up "Accounting 2010".
            Version = Val(Line.Substring(0, 2)) - 3 '2022.x
            CompanyID = CInt(Val(Line.Substring(3)))
        End If

        ' Values of 10 and above become four-digit values by adding 1993; smaller ones stay short
        ' and later print as "(V...)".
        If Version >= 10 Then
            Version = Version + 1993
        End If
        ' For versions under 15, codes 11 and 12 are reduced to 1 and 2, so they read as
        ' Accounting and Complete rather than Quantum or Unknown.
        If Version < 15 And (CompanyID = 11 Or CompanyID = 12) Then CompanyID = CompanyID - 10
        ' Codes above 200 on 2014 or later pin the version to 2014.2 and drop the 200, so 202
        ' reads as Complete 2014.2.
        If Version >= 2014 And CompanyID > 200 Then
            Version = 2014.2
            CompanyID = CompanyID - 200
        End If

        ' Codes 54 and 55 also override the version with 11.5, so they print as "(V11.5)"; any
        ' code not listed shows as "Unknown: " with the number.
        Select Case CompanyID
            Case 0 'First
                Flavor = "First Accounting"
            Case 1, 61 'Accounting, Pro or premier
                Flavor = "Accounting"
            Case 2, 62 'Complete, pro or premier
                Flavor = "Complete"
            Case 3 'Premium
                Flavor = "Premium"
            Case 4 'Manufacturing
                Flavor = "Manufacturing"
            Case 5 'Distribution            
                Flavor = "Distribution"
            Case 6 'Non Profit
                Flavor = "Non Profit"
            Case 10  'Construction
                Flavor = "Construction"
            Case 11 'Quantum
                Flavor = "Quantum"
            Case 54 'Manufacturing
                Flavor = "Manufacturing"
                Version = 11.5
            Case 55 'Distribution            
                Flavor = "Distribution"
                Version = 11.5
            Case Else
                Flavor = "Unknown: " & CompanyID
        End Select
        ' Versions under 1000 print in parentheses after a V; four-digit ones follow the flavor
        ' after a space.
        If Version < 1000 Then
            Flavor = Flavor & " (V" & Version & ")"
        Else
            Flavor = Flavor & " " & Version
        End If
    End Sub

    ''' <summary>
    ''' Percent-escapes six characters for use in a URL; "%" is replaced first so the escapes added
    ''' afterwards are not escaped again, for example "a b/c%" becomes "a%20b%2Fc%25".
    ''' </summary>
    Friend Function EncodedString(ByVal Input As String) As String

        Return Input.Replace("%", "%25").Replace("/", "%2F").Replace("+", "%2B").Replace("?", "%3F").Replace("#", "%23").Replace(" ", "%20")

    End Function

End Module
