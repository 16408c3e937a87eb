Imports System.Collections.Specialized
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

' The tests share one database, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Stands for a page's Request: the library reads Request.Form(name) late-bound.</summary>
Public Class PostedForm
    Public ReadOnly Form As New NameValueCollection
    Public Sub New(ParamArray pairs As String())
        For i As Integer = 0 To pairs.Length - 2 Step 2
            Form.Add(pairs(i), pairs(i + 1))
        Next
    End Sub
End Class

Public Module TestDb
    ''' <summary>Opens the test database as a page does, through New CDBUtil and its appSettings.</summary>
    Public Function Open() As MySqlConnection
        Return New CDBUtil().EstablishConnection()
    End Function

    ''' <summary>A statement of the test's own, its values bound as @p0, @p1 and so on.</summary>
    Public Function Sql(ByVal cnn As MySqlConnection, ByVal text As String, ParamArray values As Object()) As MySqlCommand
        Dim cmd As New MySqlCommand(text, cnn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>Empties Products and adds the given rows as ID, ProductLevelID, name, Deleted.</summary>
    Public Sub SetProducts(ByVal cnn As MySqlConnection, ParamArray rows As Object()())
        Sql(cnn, "DELETE FROM Products").ExecuteNonQuery()
        For Each row In rows
            Sql(cnn, "INSERT INTO Products (ProductID, ProductLevelID, ProductName, Deleted) VALUES (@p0, @p1, @p2, @p3)", row).ExecuteNonQuery()
        Next
    End Sub

    Public Function ProductName(ByVal cnn As MySqlConnection, ByVal id As Integer) As Object
        Return Sql(cnn, "SELECT ProductName FROM Products WHERE ProductID=@p0", id).ExecuteScalar()
    End Function
End Module
