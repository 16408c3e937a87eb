Imports System.Web
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSControl
    ''' <summary>
    ''' Builds MySQL insert and update statements from posted form fields by matching them against
    ''' the table's column list, then runs them. Every query goes through the one CDBUtil instance
    ''' held in objDB.
    ''' </summary>
    Public Class DBInfo
        Dim objDB As New CDBUtil
        ''' <summary>
        ''' Returns the reader from a DESCRIBE of the table, which gives one row per column with
        ''' Field and Type among its columns. The caller is responsible for closing it.
        ''' </summary>
        Public Function GetTableInfo(ByVal TableName As String, ByVal objCnn As MySqlConnection) As MySqlDataReader
            GetTableInfo = objDB.sqlRetrive("DESCRIBE " & TableName, objCnn)
        End Function
        ''' <summary>
        ''' Returns a two-element array built only from columns that appear in Request.Form and are
        ''' not PrimaryKey, in the table's column order. For Action "Add", element 0 is the
        ''' comma-joined column names and element 1 the matching SQL literals. For any other Action,
        ''' element 0 is comma-joined "column=value" pairs and element 1 is empty.
        ''' </summary>
        Public Function GenerateSQL(ByVal Request As Object, ByVal PrimaryKey As String, ByVal TableName As String, ByVal Action As String, ByVal objCnn As MySqlConnection)
            Dim rdrTable As MySqlDataReader
            Dim strField As String
            Dim TextField As String() 'For Update Action
            Dim FieldName As String()
            Dim FieldValue As String()
            Dim I As Integer
            Dim rtnText(1) As String

            ' This first pass only counts matching columns so the three arrays can be sized
            ' exactly. The second DESCRIBE must return the same columns for the indexes to line
            ' up.
            rdrTable = objDB.sqlRetrive("DESCRIBE " & TableName, objCnn)
            I = 0
            Do While rdrTable.Read()
                If Not Request.Form(rdrTable("Field")) Is Nothing And (rdrTable("Field") <> PrimaryKey) Then
                    I = I + 1
                End If
            Loop
            rdrTable.Close()

            ReDim TextField(0 To I - 1)
            ReDim FieldName(0 To I - 1)
            ReDim FieldValue(0 To I - 1)
            rdrTable = objDB.sqlRetrive("DESCRIBE " & TableName, objCnn)

            I = 0
            Do While rdrTable.Read()
                Dim strFieldValue As String = ""

                strField = rdrTable("Field")
                If Not Request.Form(strField) Is Nothing And (rdrTable("Field") <> PrimaryKey) Then

                    ' The type tests run in order and the first match wins. "tinyint(1)" is tested
                    ' before the general "int" substring test, so a checkbox column never reaches
                    ' the numeric branch.
                    If rdrTable("Type").IndexOf("datetime") >= 0 Then
                        Dim strDateValue As String = Request.Form(strField).ToString
                        ' One pair of surrounding quotes is removed, so "'x'" becomes x before it
                        ' is escaped and re-quoted. A blank date leaves strFieldValue as "", which
                        ' becomes NULL below.
                        If strDateValue.Length >= 2 AndAlso strDateValue.StartsWith("'") AndAlso strDateValue.EndsWith("'") Then
                            strDateValue = strDateValue.Substring(1, strDateValue.Length - 2)
                        End If
                        If Trim(strDateValue) <> "" Then
                            strFieldValue = "'" + strDateValue.Replace("'", "''") + "'"
                            strFieldValue = strFieldValue.Replace("\", "\\")
                        End If

                    ElseIf rdrTable("Type").IndexOf("tinyint(1)") >= 0 Then
                        ' Only "on", "True" or "1" store 1. Anything else, including an empty
                        ' string, stores 0.
                        If Request.Form(strField) = "on" Or Request.Form(strField) = "True" Or Request.Form(strField) = "1" Then
                            strFieldValue = "1"
                        Else
                            strFieldValue = "0"
                        End If

                    ElseIf rdrTable("Type").IndexOf("int") >= 0 Or rdrTable("Type").IndexOf("decimal") >= 0 Then
                        ' When IsNumeric accepts the input, its commas are stripped, so "1,234.5"
                        ' becomes 1234.5. Input it rejects is stored as 0.
                        If IsNumeric(Request.Form(strField)) Then
                            strFieldValue = Replace(Request.Form(strField), ",", "")
                        Else
                            strFieldValue = 0
                        End If
                    ElseIf rdrTable("Type").IndexOf("varchar") >= 0 Or rdrTable("Type").IndexOf("text") >= 0 Then
                        ' Single quotes and backslashes are doubled so the value parses as a MySQL
                        ' string literal. For example, O'Brien\x becomes 'O''Brien\\x'.
                        strFieldValue = "'" + Request.Form(strField).Replace("'", "''") + "'"
                        strFieldValue = strFieldValue.Replace("\", "\\")
                    Else
                        strFieldValue = "'" + Request.Form(strField).Replace("'", "''") + "'"
                        strFieldValue = strFieldValue.Replace("\", "\\")
                    End If

                    ' An empty text field gives "''" and an empty date gives "". Both are written
                    ' as NULL, while the numeric and boolean branches always produce a value.
                    If Trim(strFieldValue) = "" Or Trim(strFieldValue) = "''" Then
                        strFieldValue = "NULL"
                    End If

                    TextField(I) = rdrTable("Field") + "=" + strFieldValue
                    FieldName(I) = rdrTable("Field")
                    FieldValue(I) = strFieldValue
                    I = I + 1
                End If
            Loop
            rdrTable.Close()

            ' Action must be exactly "Add" to get the column and value lists; every other value
            ' gets the SET list.
            If Action = "Add" Then
                rtnText(0) = String.Join(",", FieldName)
                rtnText(1) = String.Join(",", FieldValue)
            Else
                rtnText(0) = String.Join(",", TextField)
                rtnText(1) = ""
            End If


            Return rtnText
        End Function
        ''' <summary>
        ''' For "Add", this allocates a new key and builds an insert; for any other Action, it
        ''' updates the row whose key equals the posted TableKey value. ExtraSQL needs at least one
        ''' element. For Add, element 0 holds extra columns and element 1 their values; for update,
        ''' element 0 holds extra assignments. An exception inside the Try makes the method return
        ''' the exception text instead of SQL.
        ''' </summary>
        Public Function AddUpdateQuery(ByVal TableName As String, ByVal TableKey As String, ByVal Request As Object, ByVal ExtraSQL() As String, ByVal Action As String, ByVal objCnn As MySqlConnection) As String
            Dim rtnSQL As String
            Dim UpdateSQL As String()
            ' GenerateSQL runs outside the Try, so its exceptions reach the caller.
            UpdateSQL = GenerateSQL(Request, TableKey, TableName, Action, objCnn)

            Try
                If Action = "Add" Then
                    Dim NewID As Integer
                    Dim ProductLevel As Integer
                    Dim tblSQL As String
                    Dim tblID As DataTable
                    Dim tblMaxID As DataTable

                    Dim GetID As Boolean

                    ProductLevel = 0

                    ' A numeric AddingFromBranch sets the ProductLevelID used in the range lookup
                    ' for tables outside the four listed below; otherwise that level is 0.
                    If Request.Form("AddingFromBranch") Is Nothing = False Then
                        If IsNumeric(Request.Form("AddingFromBranch")) Then
                            ProductLevel = Request.Form("AddingFromBranch")
                        End If
                    End If

                    GetID = True
                    'Get Range ID
                    Dim curRangeType As Integer = 0
                    ' The IDRangeType row whose Description equals the table name supplies the
                    ' range type. When there is no such row, the type stays 0.
                    tblSQL = "select * from IDRangeType WHERE Description='" & TableName & "'"
                    tblID = objDB.List(tblSQL, objCnn)
                    If tblID.Rows.Count > 0 Then
                        curRangeType = tblID.Rows(0)("IDRangeTypeID")
                    End If

                    If TableName = "Products" Or TableName = "ProductDept" Or TableName = "ProductGroup" Or TableName = "Staffs" Then
                        ' These four tables look up the range by the posted ProductLevelID. If
                        ' that field is absent, ToString throws and the exception text is
                        ' returned.
                        tblSQL = "Select * from IDRange WHERE ProductLevelID='" & Replace(Replace(Request.Form("ProductLevelID").ToString, "\", "\\"), "'", "''") & "' AND IDRangeTypeID=" & curRangeType.ToString
                        tblID = objDB.List(tblSQL, objCnn)
                    Else
                        tblSQL = "Select * from IDRange WHERE ProductLevelID=" & ProductLevel.ToString & " AND IDRangeTypeID=" & curRangeType.ToString
                        tblID = objDB.List(tblSQL, objCnn)
                    End If

                    'Check if got range
                    If tblID.Rows.Count > 0 Then
                        'If Yes
                        'Check Highest ID
                        If TableName = "Members" Then
                            ' The new key is one above the highest existing key inside the first
                            ' range row's MinID..MaxID. For example, with MinID 1000, MaxID 1999
                            ' and an existing maximum of 1004, NewID is 1005. With no keys in the
                            ' range, MAX is NULL, IsNumeric is false, and NewID is 1000.
                            tblSQL = "select MAX(" & TableKey & ") AS MaxID from " & TableName & " WHERE " & TableKey & " between " & tblID.Rows(0).Item("MinID").ToString & " AND " & tblID.Rows(0).Item("MaxID").ToString
                        Else
                            tblSQL = "select MAX(" & TableKey & ") AS MaxID From " & TableName & " WHERE " & TableKey & " between " & tblID.Rows(0).Item("MinID").ToString & " AND " & tblID.Rows(0).Item("MaxID").ToString
                        End If

                        tblMaxID = objDB.List(tblSQL, objCnn)
                        If IsNumeric(tblMaxID.Rows(0).Item("MaxID")) Then
                            NewID = tblMaxID.Rows(0).Item("MaxID") + 1
                        Else
                            NewID = tblID.Rows(0).Item("MinID")
                        End If

                        'Check if the highest ID is exceeded
                        If NewID > tblID.Rows(0).Item("MaxID") Then
                            GetID = False
                        End If
                    Else

                        ' Without a range, both branches do the same thing: the table-wide maximum
                        ' plus one, or 1 for an empty table.
                        If TableName = "ProductLevel" Or TableName = "CompanyProfile" Or TableName = "UserDefineDataGroup" Or TableName = "UserDefineData" Then
                            tblSQL = "select MAX(" & TableKey & ") AS MaxID from " & TableName
                            tblMaxID = objDB.List(tblSQL, objCnn)
                            If IsNumeric(tblMaxID.Rows(0).Item("MaxID")) Then
                                NewID = tblMaxID.Rows(0).Item("MaxID") + 1
                            Else
                                NewID = 1
                            End If
                            GetID = True
                        Else
                            tblSQL = "select MAX(" & TableKey & ") AS MaxID from " & TableName
                            tblMaxID = objDB.List(tblSQL, objCnn)
                            If IsNumeric(tblMaxID.Rows(0).Item("MaxID")) Then
                                NewID = tblMaxID.Rows(0).Item("MaxID") + 1
                            Else
                                NewID = 1
                            End If
                            GetID = True
                        End If

                    End If

                    If GetID = True Then

                        'Insert New Record
                        If Trim(ExtraSQL(0)) = "" Then
                            ' The key column and NewID come first, followed by the generated
                            ' columns and values, then any extra columns and values.
                            rtnSQL = "insert into " & TableName & " (" & TableKey & "," & UpdateSQL(0) & ") values (" & NewID.ToString & "," & UpdateSQL(1) & ")"
                        Else
                            rtnSQL = "insert into " & TableName & " (" & TableKey & "," & UpdateSQL(0) & "," & ExtraSQL(0) & ") values (" & NewID.ToString & "," & UpdateSQL(1) & "," & ExtraSQL(1) & ")"

                        End If
                    End If
                Else
                    If Trim(ExtraSQL(0)) = "" Then
                        ' The key is matched as a quoted string literal, escaped the same way as
                        ' text values.
                        rtnSQL = "update " & TableName & " set " & UpdateSQL(0) & " where " & TableKey & "=" & "'" & Replace(Replace(Request.Form(TableKey), "\", "\\"), "'", "''") & "'"
                    Else
                        rtnSQL = "update " & TableName & " set " & UpdateSQL(0) & "," & ExtraSQL(0) & " where " & TableKey & "=" & "'" & Replace(Replace(Request.Form(TableKey), "\", "\\"), "'", "''") & "'"
                    End If
                End If
            Catch ex As Exception
                AddUpdateQuery = ex.ToString
                Exit Function
            End Try

            Return rtnSQL
        End Function

        Public Function AddUpdateDB(ByVal Request As Object, ByVal ExtraSQL() As String, ByVal TableName As String, ByVal TableKey As String, ByVal objCnn As MySqlConnection) As String
            Dim Action As String
            Dim Query As String

            Action = "Update"

            ' A posted key equal to 0 (for example "0") marks a new record. Any other value
            ' updates the existing row.
            If Request.Form(TableKey) = 0 Then Action = "Add"

            Query = AddUpdateQuery(TableName, TableKey, Request, ExtraSQL, Action, objCnn)
            Try
                ' Whatever AddUpdateQuery returned is executed as is. On failure, the method
                ' returns the query followed by the exception text instead of "Success".
                objDB.sqlExecute(Query, objCnn)
            Catch ex As Exception
                Return Query & " : " & vbLf & ex.ToString
            End Try

            Return "Success"

        End Function

        ''' <summary>
        ''' A Deleted value of -1 counts every row; any other value counts only rows whose Deleted
        ''' column equals it, such as 0. The result is the count from the single returned row.
        ''' </summary>
        Public Function CountRecord(ByVal TableName As String, ByVal Deleted As Integer, ByVal objCnn As MySqlConnection) As Integer
            Dim tblTotal As DataTable
            If Deleted = -1 Then
                tblTotal = objDB.List("select count(*) AS totalNum from " & TableName, objCnn)
            Else
                tblTotal = objDB.List("select count(*) AS totalNum from " & TableName & " where Deleted=" & Deleted.ToString, objCnn)
            End If
            Return tblTotal.Rows(0).Item("totalNum")
        End Function

    End Class
End Namespace
