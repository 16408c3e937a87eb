Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Tests for DBInfo, which turns a posted form and a table's column types into insert and update
''' statements and runs them.
''' </summary>
Public Class DBInfoTests
    ''' <summary>
    ''' The temporary table lives only for this connection's session. Its columns cover datetime,
    ''' tinyint, int, decimal, varchar and text so each type's formatting can be checked, and Extra
    ''' is never posted.
    ''' </summary>
    Private Shared Function OpenWithSample() As MySqlConnection
        Dim cnn = Open()
        Sql(cnn, "CREATE TEMPORARY TABLE IF NOT EXISTS Sample (SampleID INT PRIMARY KEY, Made DATETIME, Active TINYINT(1), Qty INT, Price DECIMAL(10,2), Name VARCHAR(50), Note TEXT, Extra INT)").ExecuteNonQuery()
        Return cnn
    End Function

    ''' <summary>
    ''' Leaves one range type, 7, naming the table, and one range for the level from minID to maxID.
    ''' The shared 7 is what ties the IDRange row to the type.
    ''' </summary>
    Private Shared Sub SetRange(ByVal cnn As MySqlConnection, ByVal table As String, ByVal level As Integer, ByVal minID As Integer, ByVal maxID As Integer)
        Sql(cnn, "DELETE FROM IDRange").ExecuteNonQuery()
        Sql(cnn, "DELETE FROM IDRangeType").ExecuteNonQuery()
        Sql(cnn, "INSERT INTO IDRangeType VALUES (7, @p0)", table).ExecuteNonQuery()
        Sql(cnn, "INSERT INTO IDRange VALUES (@p0, 7, @p1, @p2)", level, minID, maxID).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' GetTableInfo yields one row per column in table order, each with Field and Type.
    ''' </summary>
    <Fact>
    Public Sub GetTableInfoDescribesTheColumns()
        Using cnn = Open()
            Dim rdr = New DBInfo().GetTableInfo("Products", cnn)
            Dim fields As New List(Of String)
            While rdr.Read()
                fields.Add(rdr("Field") & " " & rdr("Type"))
            End While
            Assert.Equal({"ProductID int(11)", "ProductLevelID int(11)", "ProductName varchar(100)", "Deleted tinyint(1)"}, fields)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateSQLFormatsEachPostedColumnByItsType()
        ' The SampleID key is left out of both lists, and each value shows a type's rule. The
        ' datetime passes as posted, "on" becomes 1, "1,234" loses its comma and "abc" in a
        ' decimal becomes 0. A quote and a backslash are doubled, and an empty Note becomes NULL.
        Dim form As New PostedForm("SampleID", "7", "Made", "'2024-01-02 03:04:05'", "Active", "on", "Qty", "1,234", "Price", "abc", "Name", "O'Brien\x", "Note", "")
        Using cnn = OpenWithSample()
            Dim info As New DBInfo
            ' Add answers the column list and the value list. Update answers the assignments and
            ' an empty second element.
            Assert.Equal({"Made,Active,Qty,Price,Name,Note", "'2024-01-02 03:04:05',1,1234,0,'O''Brien\\x',NULL"}, info.GenerateSQL(form, "SampleID", "Sample", "Add", cnn))
            Assert.Equal({"Made='2024-01-02 03:04:05',Active=1,Qty=1234,Price=0,Name='O''Brien\\x',Note=NULL", ""}, info.GenerateSQL(form, "SampleID", "Sample", "Update", cnn))
        End Using
    End Sub

    ''' <summary>
    ''' Posted "on", "True" and "1" all store 1 in the tinyint column, and "off" stores 0.
    ''' </summary>
    <Fact>
    Public Sub GenerateSQLStoresACheckboxAsOneOrZero()
        Using cnn = OpenWithSample()
            For Each posted In {"on", "True", "1", "off"}
                Dim expected = If(posted = "off", "0", "1")
                Assert.Equal({"Active", expected}, New DBInfo().GenerateSQL(New PostedForm("Active", posted), "SampleID", "Sample", "Add", cnn))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Level 2's range is 100 to 101, and product 1 lies outside it. The first add takes 100 and
    ''' the next 101, and a third answers Nothing because the range is used up; the posted key 0
    ''' never reaches the statement.
    ''' </summary>
    <Fact>
    Public Sub AddUpdateQueryTakesTheNextIDInTheLevelsRangeUntilItIsFull()
        Dim info As New DBInfo
        Dim form As New PostedForm("ProductID", "0", "ProductLevelID", "2", "ProductName", "Tea")
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Cake", 0})
            SetRange(cnn, "Products", 2, 100, 101)
            Dim query = info.AddUpdateQuery("Products", "ProductID", form, {"", ""}, "Add", cnn)
            Assert.Equal("insert into Products (ProductID,ProductLevelID,ProductName) values (100,2,'Tea')", query)
            Sql(cnn, query).ExecuteNonQuery()
            query = info.AddUpdateQuery("Products", "ProductID", form, {"", ""}, "Add", cnn)
            Assert.Equal("insert into Products (ProductID,ProductLevelID,ProductName) values (101,2,'Tea')", query)
            Sql(cnn, query).ExecuteNonQuery()
            Assert.Null(info.AddUpdateQuery("Products", "ProductID", form, {"", ""}, "Add", cnn))
        End Using
    End Sub

    ''' <summary>
    ''' For Document the level comes from the posted AddingFromBranch. That field is not a column,
    ''' so it is left out of the insert, and level 3 gives the range start 500.
    ''' </summary>
    <Fact>
    Public Sub AddUpdateQueryTakesOtherTablesRangeFromTheAddingBranch()
        Using cnn = Open()
            Sql(cnn, "DELETE FROM Document").ExecuteNonQuery()
            SetRange(cnn, "Document", 3, 500, 599)
            Dim form As New PostedForm("DocumentID", "0", "AddingFromBranch", "3", "ShopID", "3", "DocumentNumber", "1")
            Assert.Equal("insert into Document (DocumentID,ShopID,DocumentNumber) values (500,3,1)", New DBInfo().AddUpdateQuery("Document", "DocumentID", form, {"", ""}, "Add", cnn))
        End Using
    End Sub

    <Fact>
    Public Sub AddUpdateQueryWithoutARangeTakesMaxPlusOneAndAddsExtraFields()
        Dim info As New DBInfo
        Dim form As New PostedForm("ProductID", "4", "ProductLevelID", "0", "ProductName", "Tea")
        Using cnn = Open()
            SetProducts(cnn)
            ' With Products empty the new ID is 1 whatever key is posted. An extra pair adds its
            ' column and its value to the insert.
            Assert.Equal("insert into Products (ProductID,ProductLevelID,ProductName,Deleted) values (1,0,'Tea',1)", info.AddUpdateQuery("Products", "ProductID", form, {"Deleted", "1"}, "Add", cnn))
            SetProducts(cnn, {4, 0, "Cake", 0})
            ' With row 4 present, the new ID is the highest plus one, 4 + 1 = 5.
            Assert.Equal("insert into Products (ProductID,ProductLevelID,ProductName) values (5,0,'Tea')", info.AddUpdateQuery("Products", "ProductID", form, {"", ""}, "Add", cnn))
            ' On update only the first extra element is used, appended to the set list, and the
            ' key is compared as a quoted string.
            Assert.Equal("update Products set ProductLevelID=0,ProductName='Tea',Deleted=1 where ProductID='4'", info.AddUpdateQuery("Products", "ProductID", form, {"Deleted=1", ""}, "Update", cnn))
        End Using
    End Sub

    ''' <summary>
    ''' AddUpdateDB runs the built statement and answers "Success", here inserting ID 5. A refused
    ''' statement comes back as the query, then " : ", a line feed and the exception text.
    ''' </summary>
    <Fact>
    Public Sub AddUpdateDBSavesOrAnswersTheQueryAndError()
        Dim info As New DBInfo
        Using cnn = Open()
            SetProducts(cnn, {4, 0, "Cake", 0})
            Assert.Equal("Success", info.AddUpdateDB(New PostedForm("ProductID", "0", "ProductLevelID", "0", "ProductName", "Tea"), {"", ""}, "Products", "ProductID", cnn))
            Assert.Equal("Tea", ProductName(cnn, 5))
            Dim answer = info.AddUpdateDB(New PostedForm("ProductID", "4", "ProductName", New String("x"c, 101)), {"", ""}, "Products", "ProductID", cnn)
            Assert.StartsWith("update Products set ProductName='xxx", answer)
            Assert.Contains(" : " & vbLf & "MySql.Data.MySqlClient.MySqlException", answer)
        End Using
    End Sub

    <Fact>
    Public Sub CountRecordCountsAllOrByDeleted()
        Dim info As New DBInfo
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 1}, {3, 0, "Pie", 0})
            ' -1 counts every row, 0 only rows not deleted and 1 only deleted ones, giving 3, 2
            ' and 1.
            Assert.Equal({3, 2, 1}, {info.CountRecord("Products", -1, cnn), info.CountRecord("Products", 0, cnn), info.CountRecord("Products", 1, cnn)})
        End Using
    End Sub
End Class
