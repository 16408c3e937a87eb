Imports System
Imports System.Data
Imports MySql.Data
Imports MySql.Data.Types
Imports MySql.Data.MySqlClient
Imports DbConnLog
Namespace POSControl
''' <summary>
''' Wraps MySQL access for the rest of the program: it opens connections, runs statements and
''' queries, and performs add, update and soft-delete writes. The constructor builds
''' ConnectionString from application settings. The EstablishConnection overloads either use that
''' string or build one from a server name, and they fall back to ConnectionStringRemote when the
''' server argument is empty. Callers own each open connection that is returned, pass it into the
''' execute, list and write methods, and finally give it to CloseConnection. sqlExecute and List log
''' the failing SQL and message through ConnLogFile and then rethrow, while AddUpdateTable,
''' AddUpdatePrinter and DeleteItem catch failures and return the failing SQL text instead of
''' "Success".
''' </summary>
Public Class CDBUtil
    ''' <summary>
    ''' Used in place of a built string whenever a server argument is empty; the constructor clears
    ''' it, so it must be assigned before such a call.
    ''' </summary>
    Public ConnectionStringRemote As String
    Public Property ConnectionString() As String
        Get
            Return m_cnnstr
        End Get
        Set(ByVal Value As String)
            m_cnnstr = Value
        End Set
    End Property


    Public Property UUserName() As String
        Get
            Return m_UserName
        End Get
        Set(ByVal Value As String)
            m_UserName = Value
        End Set
    End Property
    Public Property UPassword() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

#Region "Methods exposed to the client."
    ''' <summary>
    ''' Opens with the constructor-built ConnectionString; Open throws if the server is unreachable,
    ''' and the caller must close the returned connection.
    ''' </summary>
    Public Function EstablishConnection() As MySqlConnection
        Dim objCnn As New MySqlConnection(ConnectionString)
        objCnn.Open()
        Return objCnn
    End Function
    Public Function EstablishConnection(ByVal CnnString As String) As MySqlConnection
        Dim objCnn As MySqlConnection
        Dim strCnnStr As String
        ' An empty server name skips building a string and uses ConnectionStringRemote instead.
        If CnnString = "" Then
            objCnn = New MySqlConnection(ConnectionStringRemote)
        Else
            ' The port and database are fixed here, and pooling, compression and batching are
            ' switched on.
            strCnnStr = "Port=3307" & ";Pooling=True;Use Compression=True" & ";Allow Batch=True" & ";Connection Timeout=60000" & ";UID=YOUR_DB_USER" & ";PASSWORD=YOUR_DB_PASSWORD" & ";SERVER=" & CnnString & ";DATABASE=" & "promise"
            objCnn = New MySqlConnection(strCnnStr)
        End If

        objCnn.Open()
        Return objCnn

    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String) As MySqlConnection
        Dim objCnn As MySqlConnection
        Dim strCnnStr As String
        If CnnString = "" Then
            objCnn = New MySqlConnection(ConnectionStringRemote)
        Else
            ' Both timeouts are 28800 seconds, which is 8 hours, so long-running queries are not
            ' cut off early.
            strCnnStr = "Port=" & 3307 & ";Connection Timeout=28800;default command timeout=28800" & ";UID=YOUR_DB_USER;PASSWORD=YOUR_DB_PASSWORD" & ";SERVER=" & CnnString & ";DATABASE=" & DBName
            objCnn = New MySqlConnection(strCnnStr)
        End If

        objCnn.Open()
        Return objCnn

    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String, ByVal UID As String, ByVal Password As String) As MySqlConnection
        Dim objCnn As MySqlConnection
        Dim strCnnStr As String
        If CnnString = "" Then
            objCnn = New MySqlConnection(ConnectionStringRemote)
        Else
            strCnnStr = "Port=" & 3307 & ";Connection Timeout=28800;default command timeout=28800" & ";SERVER=" & CnnString & ";DATABASE=" & DBName & ";UID=" & UID & ";PASSWORD=" & Password & ";"
            objCnn = New MySqlConnection(strCnnStr)
        End If

        objCnn.Open()
        Return objCnn

    End Function
    Public Function EstablishConnection(ByVal CnnString As String, ByVal DBName As String, ByVal UID As String, ByVal Password As String, ByVal PortNumber As String) As MySqlConnection
        Dim objCnn As MySqlConnection
        Dim strCnnStr As String
        If CnnString = "" Then
            objCnn = New MySqlConnection(ConnectionStringRemote)
        Else
            ' PortNumber is concatenated exactly as given, with no check that it is numeric.
            strCnnStr = "Port=" & PortNumber & ";Connection Timeout=28800;default command timeout=28800" & ";SERVER=" & CnnString & ";DATABASE=" & DBName & ";UID=" & UID & ";PASSWORD=" & Password & ";"
            objCnn = New MySqlConnection(strCnnStr)
        End If

        objCnn.Open()
        Return objCnn

    End Function
    ''' <summary>
    ''' Setting the ByVal parameter to Nothing clears only the local copy, so the caller's variable
    ''' still refers to the closed connection.
    ''' </summary>
    Public Sub CloseConnection(ByVal cnn As MySqlConnection)
        cnn.Close()
        cnn = Nothing
    End Sub
    Public Function sqlExecute(ByVal query As String, ByVal cnn As MySqlConnection) As Integer
        Try
            Dim recsaffected As Integer
            Dim Command As New MySqlCommand(query, cnn)
            ' ExecuteNonQuery can return -1 for statements that change no rows, and the check
            ' below maps any non-positive count to 0.
            recsaffected = Command.ExecuteNonQuery()
            If recsaffected > 0 Then
                Return recsaffected
            Else
                Return 0
            End If
        Catch ex As Exception
            ' If writing to the log fails, that logging exception is thrown and the original error
            ' is lost.
            Try
                ConnLogFile.WriteLogInfo(query)
                ConnLogFile.WriteLogInfo(ex.Message)
            Catch ex1 As Exception
                Throw ex1
            End Try
            Throw ex
        End Try
    End Function
    Public Function sqlExecute(ByVal SqlStatement As String, ByVal objConnection As MySqlConnection, ByVal objTransaction As MySqlTransaction) As Integer
        Try
            Dim recsaffected As Integer
            ' Enlists the command in the caller's transaction; committing or rolling it back is
            ' left to the caller.
            Dim Command As New MySqlCommand(SqlStatement, objConnection, objTransaction)
            recsaffected = Command.ExecuteNonQuery()
            If recsaffected > 0 Then
                Return recsaffected
            Else
                Return 0
            End If
        Catch ex As Exception
            Try
                ConnLogFile.WriteLogInfo(SqlStatement)
                ConnLogFile.WriteLogInfo(ex.Message)
            Catch ex1 As Exception
                Throw ex1
            End Try
            Throw ex
        End Try
    End Function
    Public Function sqlRetrive(ByVal query As String, ByVal cnn As MySqlConnection) As MySqlDataReader
        Dim Command As New MySqlCommand(query, cnn)
        ' The reader keeps the connection busy until it is closed, so no other command can run on
        ' that connection meanwhile.
        Return Command.ExecuteReader()
    End Function
    Public Function List(ByVal query As String, ByVal objCnn As MySqlConnection) As DataTable
        Try
            Dim objDT As New DataTable
            Dim cmd As New MySqlDataAdapter(query, objCnn)
            ' Fill opens a closed connection itself and closes it again afterwards, so this also
            ' works on a connection that is not yet open.
            cmd.Fill(objDT)
            Return objDT
        Catch ex As Exception
            Try
                ConnLogFile.WriteLogInfo(query)
                ConnLogFile.WriteLogInfo(ex.Message)
            Catch ex1 As Exception
                Throw ex1
            End Try
            Throw ex
        End Try
    End Function
    Public Function List(ByVal query As String, ByVal objCnn As MySqlConnection, ByVal objTransaction As MySqlTransaction) As DataTable
        Try
            Dim objDT As New DataTable
            ' The command is built explicitly so that the SELECT runs inside the caller's
            ' transaction.
            Dim Command As New MySqlCommand(query, objCnn, objTransaction)
            Dim cmd As New MySqlDataAdapter(Command)
            cmd.Fill(objDT)
            Return objDT
        Catch ex As Exception
            Try
                ConnLogFile.WriteLogInfo(query)
                ConnLogFile.WriteLogInfo(ex.Message)
            Catch ex1 As Exception
                Throw ex1
            End Try
            Throw ex
        End Try
    End Function
    Public Function AddUpdateTable(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal TableName As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
        Dim _transaction As MySqlTransaction
        Dim _sqllist As New DBInfo
        Dim mode As String
        ' The form value of the key field is compared through late binding: "0" selects Add, and
        ' any other value, such as "17", selects Update.
        If Request.Form(TableKey) = 0 Then
            mode = "Add"
        Else
            mode = "Update"
        End If
        Dim Query As String
        ' The statement is built before the transaction opens, so a failure here throws to the
        ' caller rather than being returned as text.
        Query = _sqllist.AddUpdateQuery(TableName, TableKey, Request, ExtraSQL, mode, objCnn)
        Try
            ' Wraps the single statement in a Serializable transaction so that it commits or rolls
            ' back as a whole.
            _transaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
            sqlExecute(Query, objCnn, _transaction)
            _transaction.Commit()
        Catch ex As Exception
            ' If BeginTransaction itself failed, _transaction is still Nothing and there is
            ' nothing to roll back; the SQL text is returned instead of an exception.
            If Not _transaction Is Nothing Then _transaction.Rollback()
            Return Query
        End Try
        Return "Success"
        'OK, not too fancy error checking right now.
        '(such as making sure the minimum requirements are met. That your tables are all there.


    End Function
    Public Function AddUpdatePrinter(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal TableName As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
        Dim _transaction As MySqlTransaction
        Dim _sqllist As New DBInfo
        Dim mode As String
        ' Printer records use -1, not 0, to mark a new record.
        If Request.Form(TableKey) = -1 Then
            mode = "Add"
        Else
            mode = "Update"
        End If
        Dim Query As String
        Query = _sqllist.AddUpdateQuery(TableName, TableKey, Request, ExtraSQL, mode, objCnn)
        Try
            _transaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
            sqlExecute(Query, objCnn, _transaction)
            _transaction.Commit()
        Catch ex As Exception
            If Not _transaction Is Nothing Then _transaction.Rollback()
            Return Query
        End Try
        Return "Success"
        'OK, not too fancy error checking right now.
        '(such as making sure the minimum requirements are met. That your tables are all there.


    End Function
    Public Function DeleteItem(ByVal TableName As String, ByVal TableKey As String, ByVal IDValue As Integer, ByVal objCnn As MySqlConnection) As String
        Dim RetVal As String
        ' Marks the row as deleted rather than removing it; for example, table Staff, key StaffID
        ' and value 5 give UPDATE Staff SET Deleted=1 WHERE StaffID=5.
        Dim Query As String = "UPDATE " & TableName & " SET Deleted=1 WHERE " & TableKey & "=" & IDValue.ToString
        Try
            sqlExecute(Query, objCnn)
            RetVal = "Success"
        Catch ex As Exception
            ' sqlExecute has already logged the failure, and the caller receives the failing
            ' statement.
            RetVal = Query
        End Try
        Return RetVal

    End Function
#End Region

    Public Function GetDBList(ByVal QueryString As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
        Dim sb As New System.Text.StringBuilder()
        Dim strRetVal As String
        Dim objTbl As New DataTable
        Dim i As Integer
        objTbl = List(QueryString, objCnn)
        ' Each row adds a leading comma; for example, keys 3, 7 and 9 give ",3,7,9".
        For i = 0 To objTbl.Rows.Count - 1
            sb = sb.Append("," & objTbl.Rows(i)(TableKey).ToString())
        Next
        strRetVal = sb.ToString()
        ' No rows, or a single row whose key is empty, yields "0" rather than an empty list.
        If Trim(strRetVal) = "," Or Trim(strRetVal) = "" Then
            strRetVal = "0"
        Else
            ' Drops the leading comma, so ",3,7,9" becomes "3,7,9".
            strRetVal = Right(strRetVal, Len(strRetVal) - 1)
        End If

        Return strRetVal
    End Function
    Public Sub New()
        Dim strPORT As String
        Try
            ' A missing DBPortNo setting returns Nothing, which VB treats as equal to "", so the
            ' default port below is used.
            strPORT = System.Configuration.ConfigurationManager.AppSettings("DBPortNo")
        Catch ex As Exception
            strPORT = ""
        End Try
        If strPORT = "" Then
            strPORT = "3307" 'Default Port
        End If
        ' Missing DBServer or DBName settings leave empty SERVER or DATABASE values, and the
        ' failure only shows up at Open.
        Me.ConnectionString() = "Port=" & strPORT & ";Connection Timeout=28800;default command timeout=28800;UID=YOUR_DB_USER;PASSWORD=YOUR_DB_PASSWORD;" & "SERVER=" & System.Configuration.ConfigurationManager.AppSettings("DBServer") & ";DATABASE=" & System.Configuration.ConfigurationManager.AppSettings("DBName")
        ConnectionStringRemote = ""

    End Sub
    ''' <summary>
    ''' Backing field for ConnectionString, set once in the constructor unless a caller replaces it.
    ''' </summary>
    Private m_cnnstr As String
    Private m_UserName As String
    Private m_Password As String


End Class
End Namespace
