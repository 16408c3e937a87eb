Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Tests for UtilityFunction's control search, language lookups, format loading and Excel export.
''' </summary>
Public Class UtilityFunctionTests
    ''' <summary>
    ''' The fifteen Property format columns that FormatParam reads. Each name is stored as its own
    ''' value, so a column landing in the wrong place would show.
    ''' </summary>
    Private Shared ReadOnly Formats As String() = {"CurrencySymbol", "CurrencyCode", "CurrencyName", "CurrencyFormat", "DateFormat", "TimeFormat", "QtyFormat", "ShortDate", "ShortDateTime", "MaterialQtyFormat", "PercentFormat", "NumericFormat", "FullDateFormat", "FullDateTimeFormat", "AccountingFormat"}

    ''' <summary>
    ''' The search goes below the first level, finding box inside panel past its sibling first, and
    ''' answers Nothing when no control has the ID.
    ''' </summary>
    <Fact>
    Public Sub FindControlRecursiveFindsADeepControlOrNothing()
        Dim root As New Control With {.ID = "root"}
        Dim panel As New Control With {.ID = "panel"}
        Dim box As New Control With {.ID = "box"}
        root.Controls.Add(New Control With {.ID = "first"})
        root.Controls.Add(panel)
        panel.Controls.Add(box)
        Dim util As New UtilityFunction
        Assert.Same(box, util.FindControlRecursive(root, "box"))
        Assert.Null(util.FindControlRecursive(root, "missing"))
    End Sub

    ''' <summary>
    ''' A NULL culture and an unknown language ID both fall back to en-US.
    ''' </summary>
    <Fact>
    Public Sub GetCultureByLangIDFallsBackToEnUS()
        Dim util As New UtilityFunction
        Using cnn = Open()
            Sql(cnn, "DELETE FROM language").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO language VALUES (1, 'th-TH'), (2, NULL)").ExecuteNonQuery()
            Assert.Equal({"th-TH", "en-US", "en-US"}, {util.GetCultureByLangID(1, cnn), util.GetCultureByLangID(2, cnn), util.GetCultureByLangID(3, cnn)})
        End Using
    End Sub

    ''' <summary>
    ''' The file name is appended under Resources in the given folder.
    ''' </summary>
    <Fact>
    Public Sub GetLangPathPointsAtTheLanguageFile()
        Assert.Equal("C:\App\Resources\Language01.xml", New UtilityFunction().GetLangPath("C:\App"))
    End Sub

    <Fact>
    Public Sub FormatParamReadsEachFormatUnderItsOwnName()
        ' format starts as Nothing and must come back filled, so FormatParam takes it by
        ' reference.
        Dim format As FormatClass = Nothing
        Using cnn = Open()
            Sql(cnn, "DELETE FROM language").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO language VALUES (1, 'th-TH')").ExecuteNonQuery()
            Sql(cnn, "DELETE FROM Property").ExecuteNonQuery()
            ' Every format column holds its own name.
            Sql(cnn, "INSERT INTO Property (ID, " & String.Join(", ", Formats) & ") VALUES (1, @p" & String.Join(", @p", Enumerable.Range(0, 15)) & ")", Formats).ExecuteNonQuery()
            Dim dt = New UtilityFunction().FormatParam(format, 1, cnn)
            ' One column per format plus CultureString, which comes from the language row.
            Assert.Equal(16, dt.Columns.Count)
            Assert.Equal("th-TH", format.CultureString)
            Assert.Equal("th-TH", dt.Rows(0)("CultureString"))
            For Each name In Formats
                Assert.Equal(name, dt.Rows(0)(name))
                Assert.Equal(name, CallByName(format, name, CallType.Get))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' With no language row and every format NULL, the returned row and the filled object both keep
    ''' a fresh FormatClass's values.
    ''' </summary>
    <Fact>
    Public Sub FormatParamKeepsTheDefaultsForNullsAndAMissingLanguage()
        Dim format As FormatClass = Nothing
        Dim defaults As New FormatClass
        Using cnn = Open()
            Sql(cnn, "DELETE FROM language").ExecuteNonQuery()
            Sql(cnn, "DELETE FROM Property").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO Property (ID) VALUES (1)").ExecuteNonQuery()
            Dim dt = New UtilityFunction().FormatParam(format, 1, cnn)
            For Each column As DataColumn In dt.Columns
                Assert.Equal(CallByName(defaults, column.ColumnName, CallType.Get), dt.Rows(0)(column))
                Assert.Equal(CallByName(defaults, column.ColumnName, CallType.Get), CallByName(format, column.ColumnName, CallType.Get))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs ExportData as a page does, on the current ASP.NET response, here over a StringWriter, and
    ''' answers its content type, disposition, charset, code page and body. Under Mono, appSettings
    ''' read empty once an HttpResponse has been made, so this runs in an application domain of its own.
    ''' </summary>
    Private Shared Function Export(ByVal css As String, ByVal charSet As String, ByVal encoding As Integer) As String()
        ' A domain callback takes no arguments, so the inputs and the five answers pass through
        ' the new domain's data slots.
        Dim other = AppDomain.CreateDomain("Export", Nothing, AppDomain.CurrentDomain.SetupInformation)
        other.SetData("Arguments", New Object() {css, charSet, encoding})
        other.DoCallBack(AddressOf ExportInThisDomain)
        Dim result = CType(other.GetData("Result"), String())
        AppDomain.Unload(other)
        Return result
    End Function

    Private Shared Sub ExportInThisDomain()
        Dim arguments = CType(AppDomain.CurrentDomain.GetData("Arguments"), Object())
        Dim util As New UtilityFunction
        Dim output As New IO.StringWriter
        ' The response starts in code page 28591, so a call that leaves the encoding alone shows
        ' it unchanged.
        Dim response As New HttpResponse(output) With {.ContentEncoding = Text.Encoding.GetEncoding(28591)}
        ' ExportData writes to HttpContext.Current's response, so a context built around this
        ' response is installed first.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), response)
        util.ExportData("<table><tr><td>Tea</td></tr></table>", "Sales 2024.xls", arguments(0), arguments(1), arguments(2))
        AppDomain.CurrentDomain.SetData("Result", {response.ContentType, response.Headers("Content-Disposition"), response.Charset, response.ContentEncoding.CodePage.ToString(), output.ToString()})
    End Sub

    ''' <summary>
    ''' The CSS file's text is inlined in a style block, and the HTML sits in a white body. The
    ''' filename is quoted in the disposition, space included.
    ''' </summary>
    <Fact>
    Public Sub ExportDataSendsTheHtmlAsAnExcelAttachment()
        Dim css = IO.Path.GetTempFileName()
        IO.File.WriteAllText(css, "td { color: red; }")
        Dim result = Export(css, "windows-874", 874)
        IO.File.Delete(css)
        Assert.Equal({"application/vnd.ms-excel", "attachment; filename=""Sales 2024.xls""", "windows-874", "874"}, result.Take(4))
        Assert.Contains("<meta http-equiv=""Content-Type"" content=""text/html; charset=windows-874"">", result(4))
        Assert.Contains("<style type=""text/css"">" & vbCrLf & "td { color: red; }" & vbCrLf & "</style>", result(4))
        Assert.Contains("<body style=""background-color:white"">" & vbCrLf & "<table><tr><td>Tea</td></tr></table>" & vbCrLf & "</body>", result(4))
    End Sub

    <Fact>
    Public Sub ExportDataDeclaresTheCharsetAndEncodingItSends()
        ' Each choice is charset, encoding argument, expected code page and expected charset.
        ' Encoding 1 gives UTF-16, -1 with "utf-8" gives UTF-8, and 0 keeps the response's 28591.
        For Each choice In {({"", "1", "1200", "utf-16"}), ({"utf-8", "-1", "65001", "utf-8"}), ({"", "0", "28591", "iso-8859-1"})}
            Dim result = Export("missing.css", choice(0), choice(1))
            Assert.Equal({choice(3), choice(2)}, result.Skip(2).Take(2))
            Assert.Contains("charset=" & choice(3) & """>", result(4))
            ' A CSS path that does not exist leaves out the style block.
            Assert.DoesNotContain("<style", result(4))
        Next
    End Sub
End Class
