Imports System.Configuration
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Exercises CDBUtil against the shared test database. Each test that reads Products first empties
''' and refills it through SetProducts, so results do not depend on earlier tests.
''' </summary>
Public Class CDBUtilTests
    ''' <summary>
    ''' Opens a connection through each EstablishConnection overload, from no arguments up to host,
    ''' database, user, password and port. Every one must be open on the promise database and must
    ''' report Closed after CloseConnection.
    ''' </summary>
    <Fact>
    Public Sub ConnectsThroughEveryOverloadAndCloses()
        Dim db As New CDBUtil
        Dim cnns As New List(Of MySqlConnection) From {
            db.EstablishConnection(),
            db.EstablishConnection("127.0.0.1"),
            db.EstablishConnection("127.0.0.1", "promise"),
            db.EstablishConnection("127.0.0.1", "promise", "YOUR_DB_USER", "YOUR_DB_PASSWORD"),
            db.EstablishConnection("127.0.0.1", "promise", "YOUR_DB_USER", "YOUR_DB_PASSWORD", "3307")}
        ' ConnectionStringRemote gets the default connection string before the call with an empty
        ' string, and that call must reach promise like the others.
        db.ConnectionStringRemote = db.ConnectionString
        cnns.Add(db.EstablishConnection(""))
        For Each cnn In cnns
            Assert.Equal(ConnectionState.Open, cnn.State)
            Assert.Equal("promise", cnn.Database)
            db.CloseConnection(cnn)
            Assert.Equal(ConnectionState.Closed, cnn.State)
        Next
    End Sub

    ''' <summary>
    ''' With no DBPortNo setting, the connection string that CDBUtil builds must begin with
    ''' Port=3307.
    ''' </summary>
    <Fact>
    Public Sub PortFallsBackTo3307WhenDBPortNoIsMissing()
        ' A second application domain whose configuration file has no appSettings.
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = "none.config"}
        ' Configuration is read per application domain, so only a new domain pointed at
        ' none.config can run CDBUtil without the test's appSettings.
        Dim other = AppDomain.CreateDomain("NoSettings", Nothing, setup)
        ' The callback runs in the other domain, so its result comes back through that domain's
        ' data slot rather than through a variable.
        other.DoCallBack(AddressOf KeepConnectionString)
        Assert.StartsWith("Port=3307;", other.GetData("ConnectionString"))
        AppDomain.Unload(other)
    End Sub

    ''' <summary>
    ''' Runs inside the settings-free domain, so this CDBUtil reads that domain's configuration.
    ''' SetData leaves the string where the caller's GetData finds it.
    ''' </summary>
    Private Shared Sub KeepConnectionString()
        AppDomain.CurrentDomain.SetData("ConnectionString", New CDBUtil().ConnectionString)
    End Sub

    ''' <summary>
    ''' sqlExecute answers the number of rows affected, with or without a transaction.
    ''' </summary>
    <Fact>
    Public Sub ExecuteReturnsRowsAffectedInOrOutOfATransaction()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 0})
            Dim tx = cnn.BeginTransaction()
            ' Both rows count as deleted inside the transaction, and the rollback brings them
            ' back. The later UPDATE therefore affects 2 rows again, while the NULL-name DELETE
            ' matches 0.
            Assert.Equal(2, db.sqlExecute("DELETE FROM Products", cnn, tx))
            tx.Rollback()
            Assert.Equal(0, db.sqlExecute("DELETE FROM Products WHERE ProductName IS NULL", cnn))
            Assert.Equal(2, db.sqlExecute("UPDATE Products SET Deleted=1", cnn))
        End Using
    End Sub

    ''' <summary>
    ''' sqlRetrive hands back an open reader with rows in query order. The third Read is False once
    ''' Tea and Cake have been read.
    ''' </summary>
    <Fact>
    Public Sub RetriveReadsTheRows()
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 0})
            Dim rdr = New CDBUtil().sqlRetrive("SELECT ProductName FROM Products ORDER BY ProductID", cnn)
            Assert.True(rdr.Read())
            Assert.Equal("Tea", rdr("ProductName"))
            Assert.True(rdr.Read())
            Assert.Equal("Cake", rdr("ProductName"))
            Assert.False(rdr.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ListFillsATableInOrOutOfATransaction()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 0})
            Assert.Equal("Cake", db.List("SELECT * FROM Products ORDER BY ProductName", cnn).Rows(0)("ProductName"))
            Dim tx = cnn.BeginTransaction()
            Sql(cnn, "DELETE FROM Products").ExecuteNonQuery()
            ' Given the transaction, List sees the uncommitted deletion and fills no rows. The
            ' rollback afterwards restores both products.
            Assert.Equal(0, db.List("SELECT * FROM Products", cnn, tx).Rows.Count)
            tx.Rollback()
        End Using
    End Sub

    ''' <summary>
    ''' Each of the four calling forms must throw MySqlException on a missing table. Each must also
    ''' leave the query text and the exception message in DbConnLog.txt in the application base
    ''' folder.
    ''' </summary>
    <Fact>
    Public Sub FailingStatementsAreLoggedAndThrownOn()
        Dim db As New CDBUtil
        Dim logFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DbConnLog.txt")
        Using cnn = Open()
            Dim tx = cnn.BeginTransaction()
            Dim calls As New List(Of Action(Of String)) From {
                Sub(q) db.sqlExecute(q, cnn), Sub(q) db.sqlExecute(q, cnn, tx), Sub(q) db.List(q, cnn), Sub(q) db.List(q, cnn, tx)}
            For i As Integer = 0 To calls.Count - 1
                ' The index makes each query text unique, so the Contains checks find this call's
                ' entry and not one left by an earlier pass.
                Dim query = "SELECT * FROM MissingTable" & i
                Dim ex = Assert.Throws(Of MySqlException)(Sub() calls(i)(query))
                Dim logged = IO.File.ReadAllText(logFile)
                Assert.Contains(query, logged)
                Assert.Contains(ex.Message, logged)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Key 0 inserts with the highest ID plus one, here 4 + 1 = 5. Any other key updates that row,
    ''' and both answer "Success".
    ''' </summary>
    <Fact>
    Public Sub AddUpdateTableAddsOnKeyZeroAndUpdatesOtherwise()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {4, 0, "Tea", 0})
            Dim empty = {"", ""}
            Assert.Equal("Success", db.AddUpdateTable(New PostedForm("ProductID", "0", "ProductLevelID", "0", "ProductName", "Cake"), empty, "Products", "ProductID", cnn))
            Assert.Equal("Cake", ProductName(cnn, 5))
            Assert.Equal("Success", db.AddUpdateTable(New PostedForm("ProductID", "4", "ProductName", "Green Tea"), empty, "Products", "ProductID", cnn))
            Assert.Equal("Green Tea", ProductName(cnn, 4))
            ' A statement the server refuses comes back as the query itself.
            Dim answer = db.AddUpdateTable(New PostedForm("ProductID", "4", "ProductName", New String("x"c, 101)), empty, "Products", "ProductID", cnn)
            Assert.StartsWith("update Products set ProductName='xxx", answer)
            Assert.Equal("Green Tea", ProductName(cnn, 4))
        End Using
    End Sub

    ''' <summary>
    ''' AddUpdatePrinter inserts when the key is -1, taking ID 2 after the only row 1, and updates
    ''' otherwise.
    ''' </summary>
    <Fact>
    Public Sub AddUpdatePrinterAddsOnKeyMinusOne()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Kitchen", 0})
            Assert.Equal("Success", db.AddUpdatePrinter(New PostedForm("ProductID", "-1", "ProductLevelID", "0", "ProductName", "Bar"), {"", ""}, "Products", "ProductID", cnn))
            Assert.Equal("Bar", ProductName(cnn, 2))
            Assert.Equal("Success", db.AddUpdatePrinter(New PostedForm("ProductID", "1", "ProductName", "Front"), {"", ""}, "Products", "ProductID", cnn))
            Assert.Equal("Front", ProductName(cnn, 1))
        End Using
    End Sub

    ''' <summary>
    ''' DeleteItem sets Deleted on the row instead of removing it, so only 2 is listed as deleted.
    ''' On failure it answers the UPDATE statement it tried.
    ''' </summary>
    <Fact>
    Public Sub DeleteItemMarksOneRowDeleted()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 0})
            Assert.Equal("Success", db.DeleteItem("Products", "ProductID", 2, cnn))
            Assert.Equal("2", db.GetDBList("SELECT ProductID FROM Products WHERE Deleted", "ProductID", cnn))
            Assert.Equal("UPDATE MissingTable SET Deleted=1 WHERE ProductID=2", db.DeleteItem("MissingTable", "ProductID", 2, cnn))
        End Using
    End Sub

    ''' <summary>
    ''' GetDBList joins the named column's values with commas in query order, and answers "0" when
    ''' no row comes back.
    ''' </summary>
    <Fact>
    Public Sub GetDBListJoinsTheKeysOrGivesZero()
        Dim db As New CDBUtil
        Using cnn = Open()
            SetProducts(cnn, {1, 0, "Tea", 0}, {2, 0, "Cake", 0}, {3, 0, "Pie", 0})
            Assert.Equal("1,2,3", db.GetDBList("SELECT ProductID FROM Products ORDER BY ProductID", "ProductID", cnn))
            Sql(cnn, "DELETE FROM Products").ExecuteNonQuery()
            Assert.Equal("0", db.GetDBList("SELECT ProductID FROM Products", "ProductID", cnn))
        End Using
    End Sub
End Class
