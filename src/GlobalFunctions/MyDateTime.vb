' Date formatting and document-number helpers for a MySQL-backed web application. MyDateTime turns
' the clock or typed date parts into ODBC-style `{ ts ... }` and `{ d ... }` literals for SQL
' text, and formats dates either with fixed patterns or with a culture and patterns looked up per
' language. FormatText builds document numbers as header, two-digit month, year, "/" and a
' six-digit running number, taking the number from the Document table and the header from
' GetDocumentType. It also pads receipt numbers and renders checkbox grids as HTML table rows. The
' classes share no state beyond the helper objects each creates as fields.
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Globalization

Namespace GlobalFunctions
Public Class MyDateTime

    Dim objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Fm is used only by the language-aware FormatDateTime overload to load culture and pattern
    ''' settings.
    ''' </summary>
    Dim Fm As New POSMySQL.POSControl.UtilityFunction


    ''' <summary>
    ''' The invariant culture keeps digits and separators fixed whatever the server culture is, so
    ''' the `{ ts 'yyyy-MM-dd HH:mm:ss' }` escape stays readable by the database driver.
    ''' </summary>
    Public Function CurrentDateTime() As String
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        CurrentDateTime = "{ ts '" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Invariant) & "' }"
        Return CurrentDateTime
    End Function

    ''' <summary>
    ''' Same as CurrentDateTime but emits the date-only `{ d 'yyyy-MM-dd' }` escape, with the time
    ''' dropped.
    ''' </summary>
    Public Function CurrentDate() As String
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        CurrentDate = "{ d '" & DateTime.Now.ToString("yyyy-MM-dd", Invariant) & "' }"
        Return CurrentDate
    End Function

    ''' <summary>
    ''' Month names come from the current thread culture. An unrecognised FormatType returns an
    ''' empty string, unlike the four-argument overload.
    ''' </summary>
    Public Function FormatDateTime(ByVal SelDateTime As Date, ByVal FormatType As String) As String

        If FormatType = "DateOnly" Then
            Return Format(SelDateTime, "d MMMM yyyy")
        ElseIf FormatType = "DateAndTime" Then
            Return Format(SelDateTime, "d MMMM yyyy HH:mm:ss")
        ElseIf FormatType = "DayYear" Then
            Return Format(SelDateTime, "MMMM yyyy")
        ElseIf FormatType = "TimeOnly" Then
            Return Format(SelDateTime, "HH:mm:ss")
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' FormatParam fills format.CultureString and returns a table whose first row supplies
    ''' FullDateFormat and FullDateTimeFormat, so it must return at least one row. Any other
    ''' FormatType is used directly as a custom format string.
    ''' </summary>
    Public Function FormatDateTime(ByVal SelDateTime As DateTime, ByVal FormatType As String, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim format As New POSMySQL.POSControl.FormatClass
        Dim dt As DataTable = Fm.FormatParam(format, LangID, objCnn)
        Dim culture As CultureInfo = New CultureInfo(format.CultureString)

        If FormatType = "DateOnly" Then
            Return SelDateTime.ToString(dt.Rows(0)("FullDateFormat"), culture)
        ElseIf FormatType = "DateAndTime" Then
            Return SelDateTime.ToString(dt.Rows(0)("FullDateTimeFormat"), culture)
        ElseIf FormatType = "DayYear" Then
            Return SelDateTime.ToString("MMMM yyyy", culture)
        ElseIf FormatType = "TimeOnly" Then
            Return SelDateTime.ToString("HH:mm:ss", culture)
        Else
            Return SelDateTime.ToString(FormatType, culture)
        End If

    End Function

    ''' <summary>
    ''' Returns "" when all three parts are blank, "InvalidDate" for partial, non-numeric or
    ''' impossible input, otherwise a `{ d ... }` literal. For example, day "5" and month "3" become
    ''' "05" and "03". The year text is copied as typed, without padding.
    ''' </summary>
    Public Function FormatDate(ByVal DateValue As String, ByVal MonthValue As String, ByVal YearValue As String) As String

        Dim RetVal As String

        ' VB `And` does not short-circuit, so all three tests run. A single blank part fails
        ' IsNumeric and leads to "InvalidDate" through the Else branch.
        If IsNumeric(DateValue) And IsNumeric(MonthValue) And IsNumeric(YearValue) Then

            If MonthValue.Length < 2 Then MonthValue = "0" & MonthValue
            If DateValue.Length < 2 Then DateValue = "0" & DateValue
            Try
                ' The Date is built only to validate the parts. An impossible day, such as 31 in a
                ' 30-day month, throws and is caught as "InvalidDate".
                Dim dtMyDate As New Date(CInt(YearValue), CInt(MonthValue), CInt(DateValue), 0, 0, 0)

                RetVal = "{ d '" & YearValue & "-" & MonthValue & "-" & DateValue & "' }"

            Catch ex As Exception
                RetVal = "InvalidDate"
            End Try

        Else
            If Trim(DateValue) = "" And Trim(MonthValue) = "" And Trim(YearValue) = "" Then
                RetVal = ""
            Else
                RetVal = "InvalidDate"
            End If
        End If

        Return RetVal

    End Function

End Class

Public Class FormatText

    Dim objDB As New POSMySQL.POSControl.CDBUtil

    ''' <summary>
    ''' With DocumentID 0 it proposes the next number for this shop, type and current month;
    ''' otherwise it rebuilds the stored number of that document. For example, header "INV", month
    ''' 03, year 2024 and running number 42 give "INV032024/000042". When YearType is 1, 543 is
    ''' added to the year.
    ''' </summary>
    Public Function DocumentNumber(ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal LangID As Integer, ByVal YearType As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim NumID As Integer = 1000001
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        Dim dtDocType As New DataTable
        Dim dt As New DataTable
        dtDocType = GetDocumentType(ShopID, DocumentTypeID, LangID, objCnn)

        Dim YearTmp As Integer
        Dim MonthTmp As String


        If DocumentID = 0 Then
            ' MAX over no rows still yields one row holding NULL. That is why Rows(0) can be read
            ' without a count check, and why the Rows.Count test below always passes.
            dt = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND ShopID=" & ShopID.ToString & " AND DocumentYear=" & DateTime.Now.ToString("yyyy", Invariant) & " AND DocumentMonth=" & DateTime.Now.Month.ToString, objCnn)
            If IsNumeric(dt.Rows(0)("MaxNumber")) Then
                ' Adding 1000000 and keeping the rightmost six digits zero-pads the number. A max
                ' of 41 gives 1000042, then "000042". A NULL max leaves the default 1000001,
                ' giving "000001".
                NumID = dt.Rows(0)("MaxNumber") + 1 + 1000000
            End If

            YearTmp = DateTime.Now.ToString("yyyy", Invariant)
            If YearType = 1 Then YearTmp = YearTmp + 543

            If dt.Rows.Count > 0 Then
                ' The header is taken from the first DocumentType row, sorted by name.
                ' ToString("MM") always yields two digits.
                DocumentNumber = dtDocType.Rows(0)("DocumentTypeHeader") + DateTime.Now.ToString("MM") + YearTmp.ToString + "/" + Microsoft.VisualBasic.Right(NumID.ToString, 6)
            Else
                DocumentNumber = ""
            End If


        Else

            ' An existing document keeps its own number, with no +1, and its stored year and
            ' month, so reprinting shows the original number.
            dt = objDB.List("SELECT DocumentNumber AS MaxNumber,DocumentYear,DocumentMonth FROM Document WHERE DocumentID=" & DocumentID.ToString & " AND ShopID=" & ShopID.ToString, objCnn)
            If dt.Rows.Count > 0 Then
                If IsNumeric(dt.Rows(0)("MaxNumber")) Then
                    NumID = dt.Rows(0)("MaxNumber") + 1000000
                End If
                YearTmp = dt.Rows(0)("DocumentYear")
                ' The stored month is padded by hand to match the two-digit "MM" used for new
                ' numbers.
                If (dt.Rows(0)("DocumentMonth") < 10) Then
                    MonthTmp = "0" + dt.Rows(0)("DocumentMonth").ToString
                Else
                    MonthTmp = dt.Rows(0)("DocumentMonth").ToString
                End If

                If YearType = 1 Then YearTmp = YearTmp + 543

                DocumentNumber = dtDocType.Rows(0)("DocumentTypeHeader") + MonthTmp + YearTmp.ToString + "/" + Microsoft.VisualBasic.Right(NumID.ToString, 6)
            Else
                DocumentNumber = ""
            End If
        End If

        Return DocumentNumber

    End Function

    ''' <summary>
    ''' Same logic as the shop-specific overload, but neither the MAX lookup nor the type lookup
    ''' filters by shop. Numbering is therefore shared across shops for a type.
    ''' </summary>
    Public Function DocumentNumber(ByVal DocumentTypeID As Integer, ByVal DocumentID As Integer, ByVal LangID As Integer, ByVal YearType As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As String

        Dim NumID As Integer = 1000001
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        Dim dtDocType As New DataTable
        Dim dt As New DataTable
        dtDocType = GetDocumentType(DocumentTypeID, LangID, objCnn)

        Dim YearTmp As Integer
        Dim MonthTmp As String


        If DocumentID = 0 Then
            dt = objDB.List("SELECT MAX(DocumentNumber) AS MaxNumber FROM Document WHERE DocumentTypeID=" & DocumentTypeID.ToString & " AND DocumentYear=" & DateTime.Now.ToString("yyyy", Invariant) & " AND DocumentMonth=" & DateTime.Now.Month.ToString, objCnn)
            If IsNumeric(dt.Rows(0)("MaxNumber")) Then
                NumID = dt.Rows(0)("MaxNumber") + 1 + 1000000
            End If

            YearTmp = DateTime.Now.ToString("yyyy", Invariant)
            If YearType = 1 Then YearTmp = YearTmp + 543

            If dt.Rows.Count > 0 Then
                DocumentNumber = dtDocType.Rows(0)("DocumentTypeHeader") + DateTime.Now.ToString("MM") + YearTmp.ToString + "/" + Microsoft.VisualBasic.Right(NumID.ToString, 6)
            Else
                DocumentNumber = ""
            End If


        Else

            dt = objDB.List("SELECT DocumentNumber AS MaxNumber,DocumentYear,DocumentMonth FROM Document WHERE DocumentID=" & DocumentID.ToString, objCnn)
            If dt.Rows.Count > 0 Then
                If IsNumeric(dt.Rows(0)("MaxNumber")) Then
                    NumID = dt.Rows(0)("MaxNumber") + 1000000
                End If
                YearTmp = dt.Rows(0)("DocumentYear")
                If (dt.Rows(0)("DocumentMonth") < 10) Then
                    MonthTmp = "0" + dt.Rows(0)("DocumentMonth").ToString
                Else
                    MonthTmp = dt.Rows(0)("DocumentMonth").ToString
                End If

                If YearType = 1 Then YearTmp = YearTmp + 543

                DocumentNumber = dtDocType.Rows(0)("DocumentTypeHeader") + MonthTmp + YearTmp.ToString + "/" + Microsoft.VisualBasic.Right(NumID.ToString, 6)
            Else
                DocumentNumber = ""
            End If

        End If

        Return DocumentNumber

    End Function

    ''' <summary>
    ''' A header of the form "Running,N" with a numeric N returns only strNumber left-padded to N
    ''' characters, so "Running,8" and "123" give "00000123". Any other header returns header +
    ''' two-digit month + year + "/" + number padded to at least six characters.
    ''' </summary>
    Public Function GetReceiptHeader(ByVal strHeaderType As String, ByVal intYear As Integer, ByVal intMonth As Integer, ByVal strNumber As String) As String

        Dim splitString As String() = strHeaderType.Split(New Char() {","c})
        Dim intCharNumber As Integer = 0
        If splitString.Length >= 2 Then
            If splitString(0) = "Running" Then
                If IsNumeric(splitString(1)) Then
                    intCharNumber = splitString(1)
                End If
            End If
        End If

        Dim strMonth As String
        If intCharNumber = 0 Then
            strMonth = intMonth
            If Len(strMonth) = 1 Then
                strMonth = "0" & intMonth
            End If
            GetReceiptHeader = strNumber
            ' The loop runs while the length is at most 5, so the result is padded to six. Longer
            ' numbers are left unchanged.
            While Len(GetReceiptHeader) <= 5
                GetReceiptHeader = "0" & GetReceiptHeader
            End While
            GetReceiptHeader = strHeaderType & strMonth & intYear & "/" & GetReceiptHeader
        Else
            Dim intStrlen As Integer = Len(strNumber)
            GetReceiptHeader = ""
            ' When strNumber is already N characters or longer, the loop runs zero times and no
            ' padding is added.
            For i As Integer = 1 To intCharNumber - intStrlen
                GetReceiptHeader = GetReceiptHeader & "0"
            Next
            GetReceiptHeader = GetReceiptHeader & strNumber
        End If

        Return GetReceiptHeader
    End Function


    ''' <summary>
    ''' Emits `&lt;tr&gt;` rows of NumCol checkbox cells, all sharing the name FormName.
    ''' CompareStringList must be wrapped in commas, such as ",3,7,", so that ",3," matches ID 3 but
    ''' not 13. For NumCol 3, cellSize rounds 33.3 to 33.
    ''' </summary>
    Public Function ArrangeTable(ByVal dtTable As DataTable, ByVal IDKey As String, ByVal NameKey As String, ByVal FormName As String, _
                                 ByVal CompareStringList As String, ByVal NumCol As Integer) As String
        Dim strStringList As String = ""
        Dim cellSize As Integer
        Dim arrayName As String
        Dim stringListAdd As String
        Dim NoCell As Integer
        Dim i As Integer
        Dim j As Integer

        cellSize = Math.Round(100 / NumCol)

        If dtTable.Rows.Count > 0 Then
            For i = 0 To dtTable.Rows.Count - 1
                If i Mod NumCol = 0 Then
                    strStringList = strStringList + "<tr>"
                End If
                stringListAdd = "," & dtTable.Rows(i)(IDKey).ToString & ","
                arrayName = ""
                If CompareStringList.IndexOf(stringListAdd) <> -1 Then
                    arrayName = "checked"
                End If
                strStringList = strStringList & "<td class=""text"" width=""" + cellSize.ToString + "%"">"
                strStringList = strStringList + "<input type=""Checkbox"" name=""" & FormName & """ value=""" & dtTable.Rows(i)(IDKey).ToString & """ " + arrayName + ">" + dtTable.Rows(i)(NameKey) + "</td>"
                If i Mod NumCol = (NumCol - 1) Then
                    strStringList = strStringList + "</tr>"
                End If
            Next
            ' After the loop, i equals Rows.Count. With 7 rows and 3 columns, 7 Mod 3 = 1, so
            ' NoCell is 2 and two blank cells fill the last row. A full last row gives NoCell =
            ' NumCol, and no padding is added.
            NoCell = NumCol - (i Mod NumCol)
            ' i is moved back to the last row index. A row already closed inside the loop (index
            ' Mod NumCol = NumCol − 1) is then not closed twice. With 7 rows, index 6 gives
            ' remainder 0, so `</tr>` is added here.
            i -= 1
            If NoCell <> NumCol Then
                For j = 1 To NoCell
                    strStringList = strStringList & "<td class=""text"" width=""" + cellSize.ToString + "%"">" + "&nbsp;</td>"
                Next
            End If
            If (i Mod NumCol) <> (NumCol - 1) Then
                strStringList = strStringList + "</tr>"
            End If
            Return strStringList
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A DocumentTypeID or LangID of 0 or less adds no filter. "WHERE 0=0" lets each optional
    ''' condition begin with AND. IsNumeric on an Integer is always true, so only the sign test
    ''' matters.
    ''' </summary>
    Public Function GetDocumentType(ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim sSql As String
        Dim Condition As String = ""

        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition = Condition + " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            Condition = Condition + " AND LangID=" & LangID.ToString
        End If

        sSql = "SELECT * FROM DocumentType WHERE 0=0 " & Condition & " ORDER BY DocumentTypeName"

        Return objDB.List(sSql, objCnn)

    End Function

    ''' <summary>
    ''' Same as the three-argument overload, plus an optional ShopID filter that is applied only
    ''' when ShopID is positive.
    ''' </summary>
    Public Function GetDocumentType(ByVal ShopID As Integer, ByVal DocumentTypeID As Integer, ByVal LangID As Integer, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection) As DataTable

        Dim sSql As String
        Dim Condition As String = ""

        If DocumentTypeID > 0 And IsNumeric(DocumentTypeID) Then
            Condition = Condition + " AND DocumentTypeID=" & DocumentTypeID.ToString
        End If
        If LangID > 0 And IsNumeric(LangID) Then
            Condition = Condition + " AND LangID=" & LangID.ToString
        End If
        If ShopID > 0 And IsNumeric(ShopID) Then
            Condition = Condition + " AND ShopID=" & ShopID.ToString
        End If

        sSql = "SELECT * FROM DocumentType WHERE 0=0 " & Condition & " ORDER BY DocumentTypeName"

        Return objDB.List(sSql, objCnn)

    End Function


End Class
End Namespace
