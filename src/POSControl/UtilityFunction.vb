' Helpers for an ASP.NET point-of-sale application: one finds a control anywhere in a page tree,
' two read display settings from MySQL, one builds a language-file path, and one streams HTML to
' the browser as an Excel download. GetCultureByLangID and FormatParam both query through the
' shared CDBUtil instance and a connection the caller supplies. FormatParam also reads the
' Property row with ID 1 and returns the merged settings twice: as a one-row DataTable and as a
' new FormatClass. ExportData writes to HttpContext.Current.Response, so it needs a live request
' and ends it.
Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Data
Namespace POSControl
Public Class UtilityFunction
    ''' <summary>
    ''' Shared query helper whose List(sql, connection) returns a DataTable; nothing in this class
    ''' opens or closes the connection passed to it.
    ''' </summary>
    Private objDB As New CDBUtil
    Private getDB As New DBInfo
    'ฟังชั่นหา Control แบบ Recursive ( เจาะลึกลงไปลูกๆๆๆๆ )
    Public Function FindControlRecursive(ByVal Root As Control, ByVal Id As String) As Control
        Dim Ctrl As Control
        Dim newCtrl As Control

        ' Depth-first, pre-order search: Root is tested before its children, and the first match
        ' in tree order wins when IDs repeat across naming containers. Root must not be Nothing.
        ' VB string equality treats Nothing as an empty string, so an empty Id also matches a
        ' control whose ID was never set.
        If Root.ID = Id Then
            Return (Root)
        End If
        ' Each child's whole subtree is searched before the next sibling, and a non-Nothing result
        ' returns at once up the recursion.
        For Each Ctrl In Root.Controls
            newCtrl = FindControlRecursive(Ctrl, Id)
            If newCtrl IsNot Nothing Then
                Return (newCtrl)
            End If
        Next
        Return (Nothing)
    End Function

    ''' <summary>
    ''' เมธอดสำหรับหาข้อมูล Language
    ''' </summary>
    ''' <param name="LangID">LangiD รหัสภาษา</param>
    ''' <param name="objCnn">objCnn Connection Object</param>
    ''' <returns>LangcultureString ข้อมูลของ Culture</returns>
    Public Function GetCultureByLangID(ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As String
        ' Fallback when the LangID has no row, the table lacks a LangCultureString column, or the
        ' value is NULL.
        Dim CultureString As String = "en-US"
        ' Only the first returned row is read.
        Dim dtLanguage As DataTable = Me.objDB.List("select * from language where LangID=" & LangID.ToString, objCnn)
        If dtLanguage.Rows.Count > 0 Then
            If dtLanguage.Columns.Contains("LangCultureString") AndAlso Not IsDBNull(dtLanguage.Rows(0)("LangCultureString")) Then
                CultureString = dtLanguage.Rows(0)("LangCultureString")
            End If
        End If
        Return CultureString
    End Function
    ''' <summary>
    ''' เมธอดสำหรับอ่าน Path ของไฟล์ภาษา
    ''' </summary>
    ''' <param name="ApplicationPath">ApplicationPath ที่อยู่ของ Application</param>
    ''' <returns>LangPath ที่อยู่ของภาษา</returns>
    Public Function GetLangPath(ByVal ApplicationPath As String) As String
        ' The file name is fixed, so every language gets the same file: C:\App gives
        ' C:\App\Resources\Language01.xml, and a path already ending in a backslash gives a
        ' doubled separator.
        Dim LangFileName = "Language01.xml"
        Dim LangPath As String = ApplicationPath
        LangPath &= "\Resources\"
        LangPath &= LangFileName
        Return LangPath
    End Function
    ''' <summary>
    ''' Layers three sources column by column: hard-coded defaults, then the language's culture,
    ''' then the Property row with ID 1. FormatObject is ByRef and is replaced by a new FormatClass,
    ''' so a caller may pass Nothing and still get a filled object. The same values also come back
    ''' as a one-row DataTable named DataOutput.
    ''' </summary>
    Public Function FormatParam(ByRef FormatObject As FormatClass, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        'ค่าเริ่มต้น 
        Dim AccountingFormat As String = "##,##0.00;(##,##0.00)"
        ' These match FormatClass's field initialisers, and each survives only when its database
        ' column is missing or NULL.
        Dim CultureString As String = "en-US"
        Dim CurrencySymbol As String = "$"
        Dim CurrencyCode As String = "US"
        Dim CurrencyName As String = "USD"
        Dim CurrencyFormat As String = "#,##0.00"
        Dim TimeFormat As String = "HH:mm:ss"
        Dim QtyFormat As String = "#,##0"
        Dim ShortDate As String = "d/M/yy"
        Dim ShortDateTime As String = "d/M/yy HH:mm"
        Dim MaterialQtyFormat As String = "#,##0.00"
        Dim PercentFormat As String = "P"
        Dim NumericFormat As String = "#,##0.00"
        Dim FullDateFormat As String = "d MMMM yyyy"
        Dim FullDateTimeFormat As String = "d MMMM yyyy HH:mm:ss"
        Dim DateFormat As String = "yyyy-MM-dd"

        ' A single global row, so the format settings are the same whatever LangID is passed.
        Dim dtProperty As DataTable = objDB.List("select * from Property where ID=1", objCnn)
        Dim dt As New DataTable("DataOutput")
        Dim c As DataColumn
        ' Sixteen String columns, named like the FormatClass properties, so the row below can be
        ' filled by name.
        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "CurrencySymbol"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "CurrencyCode"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "CurrencyName"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "CurrencyFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "DateFormat"
        dt.Columns.Add(c)


        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "TimeFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "QtyFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "ShortDate"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "ShortDateTime"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "MaterialQtyFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "PercentFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "NumericFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "FullDateFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "FullDateTimeFormat"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "CultureString"
        dt.Columns.Add(c)

        c = New DataColumn()
        c.DataType = System.Type.GetType("System.String")
        c.ColumnName = "AccountingFormat"
        dt.Columns.Add(c)

        ' Repeats GetCultureByLangID's lookup; only the culture comes from the language table.
        Dim dtLanguage As DataTable = Me.objDB.List("select * from language where LangID=" & LangID.ToString, objCnn)
        If dtLanguage.Rows.Count > 0 Then
            If dtLanguage.Columns.Contains("LangCultureString") AndAlso Not IsDBNull(dtLanguage.Rows(0)("LangCultureString")) Then
                CultureString = dtLanguage.Rows(0)("LangCultureString")
            End If
        End If
        ' With no row, every setting keeps its default. Existence is checked before NULL, so a
        ' Property table without some column still works. For example, without AccountingFormat
        ' the parenthesised-negative default stays.
        If dtProperty.Rows.Count > 0 Then
            If dtProperty.Columns.Contains("CurrencySymbol") AndAlso Not IsDBNull(dtProperty.Rows(0)("CurrencySymbol")) Then
                CurrencySymbol = dtProperty.Rows(0)("CurrencySymbol")
            End If
            If dtProperty.Columns.Contains("CurrencyCode") AndAlso Not IsDBNull(dtProperty.Rows(0)("CurrencyCode")) Then
                CurrencyCode = dtProperty.Rows(0)("CurrencyCode")
            End If

            If dtProperty.Columns.Contains("CurrencyName") AndAlso Not IsDBNull(dtProperty.Rows(0)("CurrencyName")) Then
                CurrencyName = dtProperty.Rows(0)("CurrencyName")
            End If

            If dtProperty.Columns.Contains("CurrencyFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("CurrencyFormat")) Then
                CurrencyFormat = dtProperty.Rows(0)("CurrencyFormat")
            End If
            If dtProperty.Columns.Contains("DateFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("DateFormat")) Then
                DateFormat = dtProperty.Rows(0)("DateFormat")
            End If
            If dtProperty.Columns.Contains("TimeFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("TimeFormat")) Then
                TimeFormat = dtProperty.Rows(0)("TimeFormat")
            End If
            If dtProperty.Columns.Contains("QtyFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("QtyFormat")) Then
                QtyFormat = dtProperty.Rows(0)("QtyFormat")
            End If
            If dtProperty.Columns.Contains("ShortDate") AndAlso Not IsDBNull(dtProperty.Rows(0)("ShortDate")) Then
                ShortDate = dtProperty.Rows(0)("ShortDate")
            End If
            If dtProperty.Columns.Contains("ShortDateTime") AndAlso Not IsDBNull(dtProperty.Rows(0)("ShortDateTime")) Then
                ShortDateTime = dtProperty.Rows(0)("ShortDateTime")
            End If
            If dtProperty.Columns.Contains("MaterialQtyFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("MaterialQtyFormat")) Then
                MaterialQtyFormat = dtProperty.Rows(0)("MaterialQtyFormat")
            End If
            If dtProperty.Columns.Contains("PercentFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("PercentFormat")) Then
                PercentFormat = dtProperty.Rows(0)("PercentFormat")
            End If
            If dtProperty.Columns.Contains("NumericFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("NumericFormat")) Then
                NumericFormat = dtProperty.Rows(0)("NumericFormat")
            End If
            If dtProperty.Columns.Contains("FullDateFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("FullDateFormat")) Then
                FullDateFormat = dtProperty.Rows(0)("FullDateFormat")
            End If
            If dtProperty.Columns.Contains("FullDateTimeFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("FullDateTimeFormat")) Then
                FullDateTimeFormat = dtProperty.Rows(0)("FullDateTimeFormat")
            End If
            If dtProperty.Columns.Contains("AccountingFormat") AndAlso Not IsDBNull(dtProperty.Rows(0)("AccountingFormat")) Then
                AccountingFormat = dtProperty.Rows(0)("AccountingFormat")
            End If
        End If
        Dim dRow As DataRow
        dRow = dt.NewRow()
        dRow("CurrencySymbol") = CurrencySymbol
        dRow("CurrencyCode") = CurrencyCode
        dRow("CurrencyName") = CurrencyName
        dRow("CurrencyFormat") = CurrencyFormat
        dRow("DateFormat") = DateFormat
        dRow("TimeFormat") = TimeFormat
        dRow("QtyFormat") = QtyFormat
        dRow("ShortDate") = ShortDate
        dRow("ShortDateTime") = ShortDateTime
        dRow("MaterialQtyFormat") = MaterialQtyFormat
        dRow("PercentFormat") = PercentFormat
        dRow("NumericFormat") = NumericFormat
        dRow("FullDateFormat") = FullDateFormat
        dRow("FullDateTimeFormat") = FullDateTimeFormat
        dRow("CultureString") = CultureString
        dRow("AccountingFormat") = AccountingFormat
        dt.Rows.Add(dRow)

        FormatObject = New FormatClass
        FormatObject.CultureString = CultureString
        FormatObject.CurrencySymbol = CurrencySymbol
        FormatObject.CurrencyCode = CurrencyCode
        FormatObject.CurrencyName = CurrencyName
        FormatObject.CurrencyFormat = CurrencyFormat
        FormatObject.DateFormat = DateFormat
        FormatObject.TimeFormat = TimeFormat
        FormatObject.QtyFormat = QtyFormat
        FormatObject.ShortDate = ShortDate
        FormatObject.ShortDateTime = ShortDateTime
        FormatObject.MaterialQtyFormat = MaterialQtyFormat
        FormatObject.PercentFormat = PercentFormat
        FormatObject.NumericFormat = NumericFormat
        FormatObject.FullDateFormat = FullDateFormat
        FormatObject.FullDateTimeFormat = FullDateTimeFormat
        FormatObject.AccountingFormat = AccountingFormat
        Return dt
    End Function
    ''' <summary>
    ''' Sends HtmlText as a downloadable attachment with the Excel content type. The text is wrapped
    ''' in a minimal HTML page, with the contents of CSSFile inlined as a style block.
    ''' </summary>
    Public Function ExportData(ByVal HtmlText As String, ByVal FileName As String, ByVal CSSFile As String, ByVal CharSet As String, ByVal ContentEncoding As Integer) As String
        'ตัวแปร StreamReader สำหรับอ่านข้อความจาก CSSFile
        Dim objStreamReader As StreamReader
        ' Stays empty when CSSFile does not exist, which also drops the style block below.
        Dim OutStyle As String = ""

        'เช็คไฟล์ CSS ก่อนทีจะเปิดอ่าน
        If File.Exists(CSSFile) Then
            objStreamReader = File.OpenText(CSSFile)
            OutStyle = objStreamReader.ReadToEnd
            objStreamReader.Close()
        End If
        ' สั่งดาวน์โหลด
        Dim objResponse As HttpResponse
        objResponse = HttpContext.Current.Response
        ' Discards output already buffered by the page, so the client receives only the exported
        ' document.
        objResponse.Clear()
        objResponse.ContentType = "application/vnd.ms-excel"
        ' FileName goes inside the quotes exactly as given, so the caller chooses the extension
        ' the browser saves with.
        objResponse.AddHeader("Content-Disposition", "attachment; filename=""" & FileName & """")

        'ใส่ CodePage ที่แสดง : สำหรับภาษาไทยจะใช้ 874
        If CharSet <> "" Then
            objResponse.Charset = CharSet
        End If

        ' Set ค่าเริ่มต้น
        If ContentEncoding > 0 Then
            If ContentEncoding = 1 Then
                objResponse.ContentEncoding = Encoding.Unicode
            Else
                objResponse.ContentEncoding = System.Text.Encoding.GetEncoding(ContentEncoding)
            End If
        Else
            If ContentEncoding = -1 Then
                objResponse.ContentEncoding = Encoding.UTF8
            End If
        End If
        ' Flush sends the headers set so far, so header changes after this point no longer reach
        ' the client.
        objResponse.Flush()


        ' ใส่ข้อความใน body
        objResponse.Write("<html>" & vbCrLf)
        objResponse.Write("<head>" & vbCrLf)

        'ใส่ Style
        If OutStyle <> "" Then
            objResponse.Write("<style type=""text/css"">" & vbCrLf)
            objResponse.Write(OutStyle & vbCrLf)
            objResponse.Write("</style>" & vbCrLf)
        End If
        ' Repeats the chosen encoding's WebName, for example utf-8 for -1, so the file is decoded
        ' the same way its bytes were written.
        objResponse.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=" & objResponse.ContentEncoding.WebName & """>" & vbCrLf)
        objResponse.Write("</head>" & vbCrLf)
        objResponse.Write("<body style=""background-color:white"">" & vbCrLf)
        ' Written verbatim, so HtmlText should be a ready body fragment such as a table.
        objResponse.Write(HtmlText & vbCrLf)
        objResponse.Write("</body>" & vbCrLf)
        objResponse.Write("</html>" & vbCrLf)
        ' End stops the request after the output is sent, by raising ThreadAbortException in
        ' ASP.NET, so page code after the call to ExportData does not run.
        objResponse.End()

    End Function

End Class
End Namespace
