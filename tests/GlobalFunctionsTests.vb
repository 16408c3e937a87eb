Imports System.Data
Imports System.Globalization
Imports System.Threading
Imports POSMySQL.GlobalFunctions
Imports Xunit

Public Class MyDateTimeTests
    ''' <summary>
    ''' A fixed moment, so every formatted string can be written out in full.
    ''' </summary>
    Private Shared ReadOnly Sample As New DateTime(2024, 3, 5, 14, 7, 9)

    ''' <summary>
    ''' CurrentDateTime and CurrentDate answer ODBC escape literals of the present moment, { ts
    ''' '...' } and { d '...' }.
    ''' </summary>
    <Fact>
    Public Sub CurrentDateTimeAndDateAreOdbcLiteralsOfNow()
        Dim dates As New MyDateTime
        Dim stamp = dates.CurrentDateTime()
        Dim day = dates.CurrentDate()
        Assert.Matches("^\{ ts '\d{4}-\d\d-\d\d \d\d:\d\d:\d\d' \}$", stamp)
        ' Substring(6, 19) skips the six characters of "{ ts '" and takes the 19-character
        ' timestamp, which must fall within the last minute.
        Assert.InRange(DateTime.ParseExact(stamp.Substring(6, 19), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), DateTime.Now.AddMinutes(-1), DateTime.Now)
        Assert.Equal("{ d '" & DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "' }", day)
    End Sub

    ''' <summary>
    ''' Swaps the thread culture for the work and restores it in Finally, so a failing assertion
    ''' cannot leave the culture set for later tests.
    ''' </summary>
    Private Shared Sub WithCulture(ByVal name As String, ByVal work As Action)
        Dim saved = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
        Try
            work()
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    ''' <summary>
    ''' Without a language, the thread culture decides: en-US names the month in full and DayYear
    ''' gives month and year. A format name it does not know answers "".
    ''' </summary>
    <Fact>
    Public Sub FormatDateTimeUsesTheCurrentCulture()
        Dim dates As New MyDateTime
        WithCulture("en-US", Sub() Assert.Equal({"5 March 2024", "5 March 2024 14:07:09", "March 2024", "14:07:09", ""},
            {dates.FormatDateTime(Sample, "DateOnly"), dates.FormatDateTime(Sample, "DateAndTime"), dates.FormatDateTime(Sample, "DayYear"), dates.FormatDateTime(Sample, "TimeOnly"), dates.FormatDateTime(Sample, "Other")}))
    End Sub

    ''' <summary>
    ''' Language 2 maps to en-GB, which wins over the fr-FR thread culture, and DateOnly takes
    ''' Property.FullDateFormat. A string that is not a known name is used as the pattern itself, so
    ''' "d MMM yy" gives "5 Mar 24".
    ''' </summary>
    <Fact>
    Public Sub FormatDateTimeUsesTheLanguagesCultureAndPropertyFormats()
        Dim dates As New MyDateTime
        Using cnn = Open()
            Sql(cnn, "DELETE FROM language").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO language VALUES (2, 'en-GB')").ExecuteNonQuery()
            Sql(cnn, "DELETE FROM Property").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO Property (ID, FullDateFormat) VALUES (1, 'dd/MM/yyyy')").ExecuteNonQuery()
            WithCulture("fr-FR", Sub() Assert.Equal({"05/03/2024", "5 March 2024 14:07:09", "March 2024", "14:07:09", "5 Mar 24"},
                {dates.FormatDateTime(Sample, "DateOnly", 2, cnn), dates.FormatDateTime(Sample, "DateAndTime", 2, cnn), dates.FormatDateTime(Sample, "DayYear", 2, cnn), dates.FormatDateTime(Sample, "TimeOnly", 2, cnn), dates.FormatDateTime(Sample, "d MMM yy", 2, cnn)}))
        End Using
    End Sub

    ''' <summary>
    ''' A valid day, month and year give a { d } literal, and all three blank or spaces give "". 30
    ''' February or a single blank part gives "InvalidDate".
    ''' </summary>
    <Fact>
    Public Sub FormatDateGivesALiteralBlankOrInvalidDate()
        Dim dates As New MyDateTime
        Assert.Equal("{ d '2024-03-05' }", dates.FormatDate("5", "3", "2024"))
        Assert.Equal("", dates.FormatDate("", " ", ""))
        Assert.Equal("InvalidDate", dates.FormatDate("30", "2", "2024"))
        Assert.Equal("InvalidDate", dates.FormatDate("", "3", "2024"))
    End Sub
End Class

Public Class FormatTextTests
    ''' <summary>
    ''' A number reads header, two-digit month, year, "/" and a six-digit count. In the shop the
    ''' highest this month is 41, so the next is 42; across shops the highest is 42, so the next is
    ''' 43. Receipt has none yet and starts at 1.
    ''' </summary>
    <Fact>
    Public Sub DocumentNumberCountsPerShopOrAcrossShops()
        Dim text As New FormatText
        Dim now = DateTime.Now
        Dim thisMonth = now.ToString("MM") & now.Year
        Using cnn = Open()
            Sql(cnn, "DELETE FROM DocumentType").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO DocumentType VALUES (1, 1, 1, 'Invoice', 'INV'), (2, 1, 1, 'Receipt', 'RC')").ExecuteNonQuery()
            Sql(cnn, "DELETE FROM Document").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO Document VALUES (1, 1, 1, @p0, @p1, 41), (2, 2, 1, @p0, @p1, 42), (3, 1, 1, 2023, 4, 7)", now.Year, now.Month).ExecuteNonQuery()
            ' New documents: the next number of this month, in the shop or across shops.
            Assert.Equal("INV" & thisMonth & "/000042", text.DocumentNumber(1, 1, 0, 1, 0, cnn))
            Assert.Equal("INV" & thisMonth & "/000043", text.DocumentNumber(1, 0, 1, 0, cnn))
            Assert.Equal("RC" & thisMonth & "/000001", text.DocumentNumber(1, 2, 0, 1, 0, cnn))
            ' A last argument of 1 shows the year 543 higher, as the stored 2023 becomes 2566
            ' below.
            Assert.Equal("INV" & now.ToString("MM") & (now.Year + 543) & "/000043", text.DocumentNumber(1, 0, 1, 1, cnn))
            ' Existing documents keep their stored number, month and year.
            Assert.Equal("INV042023/000007", text.DocumentNumber(1, 1, 3, 1, 0, cnn))
            Assert.Equal("INV042566/000007", text.DocumentNumber(1, 3, 1, 1, cnn))
            Assert.Equal("INV" & thisMonth & "/000042", text.DocumentNumber(1, 2, 1, 0, cnn))
            Assert.Equal("", text.DocumentNumber(1, 1, 2, 1, 0, cnn))
            Assert.Equal("", text.DocumentNumber(1, 99, 1, 0, cnn))
        End Using
    End Sub

    ''' <summary>
    ''' Header, two-digit month and year come before the number padded to six digits. "Running,n"
    ''' gives the number alone padded to n digits, and a longer number is left as it is.
    ''' </summary>
    <Fact>
    Public Sub GetReceiptHeaderPadsTheNumber()
        Dim text As New FormatText
        Assert.Equal("INV032024/000042", text.GetReceiptHeader("INV", 2024, 3, "42"))
        Assert.Equal("00000042", text.GetReceiptHeader("Running,8", 2024, 3, "42"))
        Assert.Equal("12345", text.GetReceiptHeader("Running,2", 2024, 3, "12345"))
    End Sub

    ''' <summary>
    ''' Lays the rows out the given number per table row, each as a checkbox named by the third
    ''' argument and valued with the ID. An empty table gives "".
    ''' </summary>
    <Fact>
    Public Sub ArrangeTableLaysOutCheckboxesAndFillsTheLastRow()
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        Dim cell = Function(id As Integer, name As String, mark As String) "<td class=""text"" width=""33%""><input type=""Checkbox"" name=""Shop"" value=""" & id & """ " & mark & ">" & name & "</td>"
        Dim text As New FormatText
        Assert.Equal("", text.ArrangeTable(table, "ID", "Name", "Shop", ",2,", 3))
        For Each row In {({1, "A"}), ({2, "B"}), ({3, "C"})}
            table.Rows.Add(row)
        Next
        Assert.Equal("<tr>" & cell(1, "A", "") & cell(2, "B", "checked") & cell(3, "C", "") & "</tr>", text.ArrangeTable(table, "ID", "Name", "Shop", ",2,", 3))
        table.Rows.Add(13, "D")
        table.Rows.Add(5, "E")
        ' ",3,5," checks 3 and 5 but not 13, so whole IDs are matched. The second row holds two
        ' items and gets one &nbsp; cell to reach three.
        Assert.Equal("<tr>" & cell(1, "A", "") & cell(2, "B", "") & cell(3, "C", "checked") & "</tr><tr>" & cell(13, "D", "") & cell(5, "E", "checked") & "<td class=""text"" width=""33%"">&nbsp;</td></tr>",
                     text.ArrangeTable(table, "ID", "Name", "Shop", ",3,5,", 3))
    End Sub

    ''' <summary>
    ''' Two arguments give type 1's INV and IV, and type 0 adds RC. The three-argument forms also
    ''' drop IV, whose second value is 2, and their zeros let FA and RC back in.
    ''' </summary>
    <Fact>
    Public Sub GetDocumentTypeFiltersByTypeLanguageAndShop()
        Dim text As New FormatText
        Using cnn = Open()
            Sql(cnn, "DELETE FROM DocumentType").ExecuteNonQuery()
            Sql(cnn, "INSERT INTO DocumentType VALUES (1, 1, 1, 'Invoice', 'INV'), (1, 2, 1, 'Invoice 2', 'IV'), (1, 1, 2, 'Facture', 'FA'), (2, 1, 1, 'Bill', 'RC')").ExecuteNonQuery()
            Dim headers = Function(dt As DataTable) String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("DocumentTypeHeader")))
            Assert.Equal("INV,IV", headers(text.GetDocumentType(1, 1, cnn)))
            Assert.Equal("RC,INV,IV", headers(text.GetDocumentType(0, 1, cnn)))
            Assert.Equal("INV", headers(text.GetDocumentType(1, 1, 1, cnn)))
            Assert.Equal("RC,FA,INV", headers(text.GetDocumentType(1, 0, 0, cnn)))
        End Using
    End Sub
End Class
