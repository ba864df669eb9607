Imports System.Text
Imports System.Web
Imports MySqlConnector

Namespace HelpersObnorelPublic

    ''' <summary>
    ''' Database access for the whole server. The connection is the first MySQL entry of the
    ''' DB_Connection list kept in Application("AppDbConnections"); MariaDB is reached through
    ''' MySqlConnector. Values this class puts into the SQL it builds itself go as parameters;
    ''' WHERE strings, ORDER BY strings and whole statements given by the callers run as given.
    ''' </summary>
    Partial Public Class SQL2

        Public Enum dbTypes
            MySql = 0
            OleDb = 1
            SQLite = 2
            MSAccess = 3
        End Enum

        ''' <summary>
        ''' One database connection as listed in config.ini (db_connections).
        ''' </summary>
        Public Class DB_Connection
            Public Property Index As Integer
            Public Property ID As String
            Public Property Type As dbTypes
            Public Property ConnectionString As String

            Public Sub New(index As Integer, id As String, type As dbTypes, connectionString As String)
                Me.Index = index
                Me.ID = id
                Me.Type = type
                Me.ConnectionString = connectionString
            End Sub
        End Class

        ''' <summary>
        ''' A column name and the value to write into it (SaveRow, SaveMultiRows, UpdateMultiRows).
        ''' </summary>
        Public Class FieldValue
            Public Property Name As String
            Public Property Value As Object

            Public Sub New(name As String, value As Object)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

#Region "Connection"
        ''' <summary>
        ''' Used when there is no HttpContext or its application holds no "AppDbConnections" list
        ''' (for example in tests).
        ''' </summary>
        Public Shared Property FallbackConnections As List(Of DB_Connection)

        Private Shared Function GetConnectionEntry() As DB_Connection
            Dim list As List(Of DB_Connection) = Nothing
            If HttpContext.Current IsNot Nothing Then
                list = TryCast(HttpContext.Current.Application("AppDbConnections"), List(Of DB_Connection))
            End If
            If list Is Nothing Then list = FallbackConnections
            If list Is Nothing OrElse list.Count = 0 Then Return Nothing
            Dim entry As DB_Connection = list.Find(Function(x) x IsNot Nothing AndAlso x.Type = dbTypes.MySql)
            If entry Is Nothing Then entry = list(0)
            Return entry
        End Function

        ''' <summary>
        ''' Type of the connection in use; MySql when none is configured.
        ''' </summary>
        Public Shared Function GetDbType() As dbTypes
            Dim entry As DB_Connection = GetConnectionEntry()
            If entry Is Nothing Then Return dbTypes.MySql
            Return entry.Type
        End Function

        Private Shared Function OpenConnection() As MySqlConnection
            Dim entry As DB_Connection = GetConnectionEntry()
            If entry Is Nothing OrElse String.IsNullOrEmpty(entry.ConnectionString) Then
                Throw New InvalidOperationException("No database connection is configured (AppDbConnections).")
            End If
            If entry.Type <> dbTypes.MySql Then
                Throw New NotSupportedException(String.Format("Database type {0} is not supported.", entry.Type))
            End If
            Dim conn As New MySqlConnection(entry.ConnectionString)
            conn.Open()
            Return conn
        End Function

        Private Shared Function NewCommand(conn As MySqlConnection, sql As String, Optional tx As MySqlTransaction = Nothing) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, conn, tx)
            cmd.CommandTimeout = 300
            Return cmd
        End Function

        Private Shared Sub AddParam(cmd As MySqlCommand, name As String, value As Object)
            If value Is Nothing Then
                value = DBNull.Value
            ElseIf TypeOf value Is [Enum] Then
                value = Convert.ToInt64(value)
            End If
            cmd.Parameters.AddWithValue(name, value)
        End Sub

        ''' <summary>Backquotes a column name built into SQL.</summary>
        Private Shared Function Q(name As String) As String
            Return "`" & name.Replace("`", "``") & "`"
        End Function

        Private Shared Function FillTable(sql As String, Optional key As Object = Nothing) As DataTable
            Return GetDataTable(sql, If(key Is Nothing, Nothing, New List(Of FieldValue) From {New FieldValue("key", key)}))
        End Function

        Private Shared Function FirstRow(dt As DataTable) As DataRow
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        Private Shared Function WhereOrder(where As String, orderBy As String) As String
            Dim s As String = ""
            If where > "" Then s &= " WHERE " & where
            If orderBy > "" Then s &= " ORDER BY " & orderBy
            Return s
        End Function
#End Region

#Region "Given SQL"
        ''' <summary>Runs the statement(s); throws on a database error.</summary>
        Public Shared Function ExecuteCommand(sql As String) As Boolean
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, sql)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        End Function

        Public Shared Function ExecuteCommand(sql As StringBuilder) As Boolean
            Return ExecuteCommand(sql.ToString)
        End Function

        ''' <summary>First row of the result, or Nothing.</summary>
        Public Shared Function GetDataRow(sql As String) As DataRow
            Return FirstRow(FillTable(sql))
        End Function

        Public Shared Function GetDataTable(sql As StringBuilder) As DataTable
            Return FillTable(sql.ToString)
        End Function

        ''' <summary>First column of the first row, or Nothing.</summary>
        Public Shared Function GetScalar(sql As StringBuilder) As Object
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, sql.ToString)
                    Dim result As Object = cmd.ExecuteScalar()
                    If result Is DBNull.Value Then Return Nothing
                    Return result
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Runs a batch of SELECT statements; the n-th result set becomes the table named
        ''' tableNames(n).
        ''' </summary>
        Public Shared Function GetDataSet(sql As String, tableNames As String()) As DataSet
            Dim ds As New DataSet
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, sql)
                    Using da As New MySqlDataAdapter(cmd)
                        For i As Integer = 0 To tableNames.Length - 1
                            da.TableMappings.Add(If(i = 0, "Table", "Table" & i), tableNames(i))
                        Next
                        da.Fill(ds)
                    End Using
                End Using
            End Using
            Return ds
        End Function

        ''' <summary>
        ''' Runs the statement with its @placeholders bound to the values: each FieldValue's Name
        ''' is a placeholder without the @. Returns the rows of the first result set (an empty
        ''' table when there is none); throws on a database error.
        ''' </summary>
        Public Shared Function GetDataTable(sql As String, parameters As List(Of FieldValue)) As DataTable
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, sql)
                    If parameters IsNot Nothing Then parameters.ForEach(Sub(p) AddParam(cmd, "@" & p.Name, p.Value))
                    Dim dt As New DataTable
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    Return dt
                End Using
            End Using
        End Function

        ''' <summary>
        ''' As GetDataTable(sql, parameters), for statements without result: returns the number of
        ''' rows matched; throws on a database error.
        ''' </summary>
        Public Shared Function ExecuteCommand(sql As String, parameters As List(Of FieldValue)) As Integer
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, sql)
                    If parameters IsNot Nothing Then parameters.ForEach(Sub(p) AddParam(cmd, "@" & p.Name, p.Value))
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function
#End Region

#Region "SELECT"
        Public Shared Function SELECT_FROM_TABLE(table As String) As DataTable
            Return FillTable("SELECT * FROM " & table)
        End Function

        ''' <summary>The given columns (a comma-separated list) of every row.</summary>
        Public Shared Function SELECT_FROM_TABLE(table As String, selectFields As String) As DataTable
            Return FillTable(String.Format("SELECT {0} FROM {1}", If(selectFields > "", selectFields, "*"), table))
        End Function

        Public Shared Function SELECT_FROM_TABLE(table As String, where As String, orderBy As String) As DataTable
            Return FillTable("SELECT * FROM " & table & WhereOrder(where, orderBy))
        End Function

        ''' <summary>The conditions are joined with AND.</summary>
        Public Shared Function SELECT_FROM_TABLE(table As String, wheres As ArrayList, orderBy As String) As DataTable
            Dim parts As New List(Of String)
            For Each w As Object In wheres
                If CStr(w) > "" Then parts.Add("(" & CStr(w) & ")")
            Next
            Return SELECT_FROM_TABLE(table, String.Join(" AND ", parts), orderBy)
        End Function

        ''' <summary>
        ''' maxRows 0 returns every row; otherwise at most maxRows rows from startRow (0-based).
        ''' </summary>
        Public Shared Function SELECT_FROM_TABLE(table As String, selectFields As String, orderBy As String, maxRows As Integer, where As String, startRow As Integer) As DataTable
            Dim sql As String = String.Format("SELECT {0} FROM {1}", If(selectFields > "", selectFields, "*"), table) & WhereOrder(where, orderBy)
            If maxRows > 0 Then sql &= String.Format(" LIMIT {0}, {1}", Math.Max(startRow, 0), maxRows)
            Return FillTable(sql)
        End Function

        ''' <summary>First matching row or Nothing; limitToOne asks the database for one row only.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(table As String, where As String, limitToOne As Boolean) As DataRow
            Return FirstRow(FillTable("SELECT * FROM " & table & WhereOrder(where, "") & If(limitToOne, " LIMIT 1", "")))
        End Function

        ''' <summary>Every row whose keyField equals keyValue.</summary>
        Public Shared Function SELECT_FROM_TABLE(table As String, keyValue As Object, keyField As String, orderBy As String) As DataTable
            Return FillTable(String.Format("SELECT * FROM {0} WHERE {1}=@key", table, Q(keyField)) & WhereOrder("", orderBy), If(keyValue, ""))
        End Function

        ''' <summary>First row whose keyField equals keyValue, or Nothing.</summary>
        Public Shared Function SELECT_ROW_FROM_TABLE(table As String, keyValue As Object, keyField As String, orderBy As String) As DataRow
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1}=@key", table, Q(keyField))
            If orderBy > "" Then sql &= " ORDER BY " & orderBy
            Return FirstRow(FillTable(sql & " LIMIT 1", If(keyValue, "")))
        End Function

        Public Shared Function SELECT_COUNT_FROM_TABLE(table As String, where As String) As Integer
            Dim dt As DataTable = FillTable("SELECT COUNT(*) FROM " & table & WhereOrder(where, ""))
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>
        ''' The field of the first matching row converted to returnType; a missing row or NULL gives
        ''' the type's empty value ("" for String).
        ''' </summary>
        Public Shared Function SELECT_SCALAR_FROM_TABLE(table As String, field As String, where As String, returnType As Type) As Object
            Dim row As DataRow = FirstRow(FillTable(String.Format("SELECT {0} FROM {1}", field, table) & WhereOrder(where, "") & " LIMIT 1"))
            Dim value As Object = If(row Is Nothing, Nothing, row(0))
            If value Is Nothing OrElse value Is DBNull.Value Then
                If returnType Is GetType(String) Then Return ""
                If returnType.IsValueType Then Return Activator.CreateInstance(returnType)
                Return Nothing
            End If
            If returnType Is GetType(Object) OrElse returnType.IsInstanceOfType(value) Then Return value
            Return Convert.ChangeType(value, returnType)
        End Function
#End Region

#Region "Write"
        Private Shared Function ToFieldList(fieldValues As IEnumerable) As List(Of FieldValue)
            Dim list As New List(Of FieldValue)
            For Each o As Object In fieldValues
                list.Add(DirectCast(o, FieldValue))
            Next
            Return list
        End Function

        Private Shared Function FindField(fields As List(Of FieldValue), name As String) As FieldValue
            Return fields.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Adds the key field with a new 32-character GUID when the row has none and the key is a
        ''' string; an integer key is left to the database.
        ''' </summary>
        Private Shared Function WithKey(fields As List(Of FieldValue), keyField As String, keyType As Type) As List(Of FieldValue)
            Dim key As FieldValue = FindField(fields, keyField)
            If (key Is Nothing OrElse Convert.ToString(key.Value) = "") AndAlso (keyType Is Nothing OrElse keyType Is GetType(String)) Then
                Dim result As New List(Of FieldValue)(fields)
                If key IsNot Nothing Then result.Remove(key)
                result.Insert(0, New FieldValue(keyField, NewKey()))
                Return result
            End If
            Return fields
        End Function

        Private Shared Function NewKey() As String
            Return Guid.NewGuid().ToString("N")
        End Function

        Private Shared Function InsertCommand(conn As MySqlConnection, tx As MySqlTransaction, table As String, fields As List(Of FieldValue), upsert As Boolean) As MySqlCommand
            Dim names As New List(Of String)
            Dim pars As New List(Of String)
            Dim cmd As MySqlCommand = NewCommand(conn, "", tx)
            For i As Integer = 0 To fields.Count - 1
                names.Add(Q(fields(i).Name))
                pars.Add("@p" & i)
                AddParam(cmd, "@p" & i, fields(i).Value)
            Next
            Dim sql As String = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(",", names), String.Join(",", pars))
            If upsert Then sql &= " ON DUPLICATE KEY UPDATE " & String.Join(",", names.Select(Function(n) String.Format("{0}=VALUES({0})", n)))
            cmd.CommandText = sql
            Return cmd
        End Function

        ''' <summary>
        ''' Writes one row. isNewRow True inserts at once. Otherwise the row whose keyField equals
        ''' keyValue is updated with the fields (a key field among them renames the key), or
        ''' inserted when there is none. An empty keyValue takes the key field's value from the
        ''' fields, or inserts a new row under a new GUID. fieldValues: ArrayList or
        ''' List(Of FieldValue). Returns False on a database error.
        ''' </summary>
        Public Shared Function SaveRow(table As String, fieldValues As IEnumerable, keyField As String, keyValue As String, isNewRow As Boolean) As Boolean
            Try
                Dim fields As List(Of FieldValue) = ToFieldList(fieldValues)
                Dim keyInFields As FieldValue = FindField(fields, keyField)
                If keyValue = "" AndAlso keyInFields IsNot Nothing Then keyValue = Convert.ToString(keyInFields.Value)
                If keyValue = "" Then
                    keyValue = NewKey()
                    isNewRow = True
                End If
                Using conn As MySqlConnection = OpenConnection()
                    Dim exists As Boolean = False
                    If Not isNewRow Then
                        Using cmd As MySqlCommand = NewCommand(conn, String.Format("SELECT COUNT(*) FROM {0} WHERE {1}=@key", table, Q(keyField)))
                            AddParam(cmd, "@key", keyValue)
                            exists = CLng(cmd.ExecuteScalar()) > 0
                        End Using
                    End If
                    If exists Then
                        If fields.Count = 0 Then Return True
                        Using cmd As MySqlCommand = NewCommand(conn, "")
                            Dim sets As New List(Of String)
                            For i As Integer = 0 To fields.Count - 1
                                sets.Add(String.Format("{0}=@p{1}", Q(fields(i).Name), i))
                                AddParam(cmd, "@p" & i, fields(i).Value)
                            Next
                            AddParam(cmd, "@key", keyValue)
                            cmd.CommandText = String.Format("UPDATE {0} SET {1} WHERE {2}=@key", table, String.Join(",", sets), Q(keyField))
                            cmd.ExecuteNonQuery()
                        End Using
                    Else
                        If keyInFields Is Nothing Then
                            fields.Insert(0, New FieldValue(keyField, keyValue))
                        End If
                        Using cmd As MySqlCommand = InsertCommand(conn, Nothing, table, fields, False)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                End Using
                Return True
            Catch ex As Exception
                Trace.TraceError("SQL2.SaveRow({0}): {1}", table, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts the rows in one transaction (all or none); a row without its string key gets a
        ''' new GUID. count is the number of rows inserted.
        ''' </summary>
        Public Shared Function SaveMultiRows(table As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, ByRef count As Integer) As Boolean
            Return WriteRows(table, rows, keyField, keyType, count, False)
        End Function

        ''' <summary>
        ''' Inserts each row or, when its key exists, updates it (one transaction, all or none); a
        ''' row without its string key gets a new GUID. count is the number of rows written.
        ''' </summary>
        Public Shared Function UpdateMultiRows(table As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, ByRef count As Integer) As Boolean
            Return WriteRows(table, rows, keyField, keyType, count, True)
        End Function

        Private Shared Function WriteRows(table As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, ByRef count As Integer, upsert As Boolean) As Boolean
            count = 0
            If rows Is Nothing OrElse rows.Count = 0 Then Return True
            Try
                Using conn As MySqlConnection = OpenConnection()
                    Using tx As MySqlTransaction = conn.BeginTransaction()
                        Dim written As Integer = 0
                        For Each row As List(Of FieldValue) In rows
                            Using cmd As MySqlCommand = InsertCommand(conn, tx, table, WithKey(row, keyField, keyType), upsert)
                                cmd.ExecuteNonQuery()
                            End Using
                            written += 1
                        Next
                        tx.Commit()
                        count = written
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Trace.TraceError("SQL2.{0}({1}): {2}", If(upsert, "UpdateMultiRows", "SaveMultiRows"), table, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Deletes the rows matching the WHERE condition; an empty condition deletes nothing.</summary>
        Public Shared Function DELETE_FROM_TABLE(table As String, where As StringBuilder) As Boolean
            If where Is Nothing OrElse where.Length = 0 Then Return False
            Return ExecuteCommand(String.Format("DELETE FROM {0} WHERE {1}", table, where.ToString))
        End Function

        ''' <summary>Deletes the rows whose field holds one of the values.</summary>
        Public Shared Function DELETE_FROM_TABLE(table As String, values As ArrayList, field As String) As Boolean
            If values Is Nothing OrElse values.Count = 0 Then Return True
            Using conn As MySqlConnection = OpenConnection()
                Using cmd As MySqlCommand = NewCommand(conn, "")
                    Dim pars As New List(Of String)
                    For i As Integer = 0 To values.Count - 1
                        pars.Add("@p" & i)
                        AddParam(cmd, "@p" & i, values(i))
                    Next
                    cmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} IN ({2})", table, Q(field), String.Join(",", pars))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        End Function
#End Region

    End Class

End Namespace
