Imports System.Text
Imports MySqlConnector

Namespace HelpersObnorelPublic

    Partial Public Class SQL2

        ''' <summary>
        ''' Creates the table with the fields (list order, primary key from the fields flagged as
        ''' key) when it does not exist; on an existing table adds every missing column, after the
        ''' column it names when that one exists, else at the end. Existing columns and the key are
        ''' left as they are. fields holds SQL2.MySQL.CheckDB.TableField items.
        ''' </summary>
        Public Shared Sub CheckDBTable(table As String, fields As ArrayList)
            Dim cols As New List(Of MySQL.CheckDB.TableField)
            For Each o As Object In fields
                Dim f As MySQL.CheckDB.TableField = TryCast(o, MySQL.CheckDB.TableField)
                ' Any item that is not a MySQL TableField, including Nothing, stops the check
                ' before any SQL runs, so a mixed list changes nothing in the database.
                If f Is Nothing Then Throw New NotSupportedException("CheckDBTable supports MySQL table fields only.")
                ' Duplicate names are compared without case and only the first entry is kept; for
                ' example, fields "Id" then "ID" keep only "Id" with its type, key flag and
                ' position.
                If Not cols.Exists(Function(x) String.Equals(x.Name, f.Name, StringComparison.OrdinalIgnoreCase)) Then cols.Add(f)
            Next

            ' An empty column list is the only sign of a missing table, so a table with zero
            ' readable columns takes the create branch. The case-insensitive set also matches
            ' later lookups such as AfterColumn without case.
            Dim present As New HashSet(Of String)(MySQL.CheckDB.GetColumns(table), StringComparer.OrdinalIgnoreCase)
            If present.Count = 0 Then
                ' Column clauses keep the list order, and the key clause is appended after all of
                ' them.
                Dim defs As New List(Of String)(cols.Select(Function(x) x.ColumnDefinition()))
                ' Key columns follow their order in the list, each backquoted; for example, Id and
                ' Nr flagged as keys give PRIMARY KEY (`Id`,`Nr`).
                Dim keys As List(Of String) = cols.Where(Function(x) x.IsPrimaryKey).Select(Function(x) Q(x.Name)).ToList()
                ' With no field flagged as key, the table is created without a primary key;
                ' AddPrimaryKeys can set one later.
                If keys.Count > 0 Then defs.Add(String.Format("PRIMARY KEY ({0})", String.Join(",", keys)))
                ' The table name goes into the statement as given, unquoted. IF NOT EXISTS keeps
                ' the statement from failing when the table already exists by the time it runs.
                ExecuteCommand(String.Format("CREATE TABLE IF NOT EXISTS {0} ({1})", table, String.Join(", ", defs)))
            Else
                ' Each missing column is added by its own ALTER statement, so an error on one
                ' field leaves the columns added before it in place and skips the rest.
                For Each f As MySQL.CheckDB.TableField In cols
                    If Not present.Contains(f.Name) Then
                        ' Only missing columns are touched; a field whose column exists with
                        ' another type or default is not altered.
                        Dim sql As String = String.Format("ALTER TABLE {0} ADD COLUMN {1}", table, f.ColumnDefinition())
                        ' AFTER is used only when the named column is present, which includes
                        ' columns added earlier in this loop. For example, with A present and
                        ' fields B after A and C after B, both land in order; an unknown or empty
                        ' name appends at the end.
                        If f.AfterColumn > "" AndAlso present.Contains(f.AfterColumn) Then sql &= " AFTER " & Q(f.AfterColumn)
                        ' A copying ALTER rebuilds the table: columns dropped instantly before would
                        ' otherwise stay hidden in the row format until the row size limit refuses
                        ' further columns.
                        ExecuteCommand(sql & ", ALGORITHM=COPY")
                        ' Recording the new column lets later fields in the same list use it as
                        ' their AfterColumn.
                        present.Add(f.Name)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The nested classes group the column descriptions by database kind; only the MySQL ones
        ''' are turned into SQL.
        ''' </summary>
        Public Class MySQL

            ''' <summary>
            ''' Base of the MySQL table checks (HelpersAutoprov.Queries.CheckDB.MySQL).
            ''' </summary>
            Public Class CheckDB

                ''' <summary>
                ''' The column types of the table checks. The files use several vocabularies; each
                ''' name maps to one MySQL type in TableField.SqlType.
                ''' </summary>
                Public Enum FieldType
                    ' Queries.vb
                    _Binary
                    _Bool
                    _DateTime
                    _Decimal
                    _GermanText
                    _Int
                    _IntText
                    _Password
                    _SmallInt
                    _Text
                    _Timestamp
                    ' Queries.CheckDB.MySQL.Provisioning.vb (TEXT, TIMESTAMP, DATETIME, CHAR also serve Queries.CheckDB.MySQL.LicenseLogsAndRequests.vb and CheckDB.vb)
                    BIGINT
                    BIGINT_UN
                    ''' <summary>
                    ''' Maps to TINYINT(1) together with the other boolean names.
                    ''' </summary>
                    BLEANO
                    ''' <summary>
                    ''' Brackets let keyword names such as BYTE, CHAR and INTEGER serve as member
                    ''' names.
                    ''' </summary>
                    [BYTE]
                    [CHAR]
                    DATETIME
                    [INTEGER]
                    INTEGER_UN
                    LONGBLOB
                    SMALLINT
                    SMALLINT_UN
                    TEXT
                    TIMESTAMP
                    UNIQUEIDENTIFIER
                    VARCHAR
                    ' Queries.CheckDB.MySQL.LicenseLogsAndRequests.vb
                    [date]
                    [decimal]
                    decimal_10_2
                    int
                    int_11
                    tinyint_1
                    varchar_45
                    varchar_50
                    varchar_100
                    varchar_255
                    ' MySQL.vb
                    TYPE_BIGINT
                    TYPE_BIGINT_UNSIGNED
                    TYPE_BOOLEAN
                    TYPE_DATETIME
                    TYPE_DOUBLE
                    TYPE_INTEGER
                    TYPE_LONGTEXT
                    TYPE_MEDIUMTEXT
                    TYPE_SMALLINT
                    TYPE_TEXT
                    TYPE_TIMESTAMP
                    TYPE_VARCHAR_255
                    TYPE_VARCHAR_1000
                    TYPE_VARCHAR_4096
                    ' CheckDB.vb
                    Blob
                    [Long]
                    MediumText
                    Money
                End Enum

                ''' <summary>
                ''' One column: name, type, the column it follows, NOT NULL, default value, part of
                ''' the primary key, AUTO_INCREMENT, comment.
                ''' </summary>
                Public Class TableField
                    Public Property Name As String
                    Public Property Type As FieldType
                    ''' <summary>
                    ''' Empty, or naming a column the table lacks, means the new column is appended
                    ''' at the end.
                    ''' </summary>
                    Public Property AfterColumn As String
                    Public Property NotNull As Boolean
                    ''' <summary>
                    ''' Empty means no DEFAULT clause, unless a NOT NULL column receives '' or 0 in
                    ''' ColumnDefinition.
                    ''' </summary>
                    Public Property DefaultValue As String
                    ''' <summary>
                    ''' A key column is always written NOT NULL and may get a shorter type from
                    ''' SqlType.
                    ''' </summary>
                    Public Property IsPrimaryKey As Boolean
                    ''' <summary>
                    ''' Ignored for TIMESTAMP columns, whose default clause takes precedence in
                    ''' ColumnDefinition.
                    ''' </summary>
                    Public Property AutoIncrement As Boolean
                    Public Property Comment As String

                    ''' <summary>
                    ''' Only name, type and afterColumn are required; the rest default to a nullable
                    ''' column that is not a key, with no default and no comment.
                    ''' </summary>
                    Public Sub New(name As String, type As FieldType, afterColumn As String, Optional notNull As Boolean = False, Optional defaultValue As String = "", Optional isPrimaryKey As Boolean = False, Optional autoIncrement As Boolean = False, Optional comment As String = "")
                        Me.Name = name
                        Me.Type = type
                        Me.AfterColumn = afterColumn
                        Me.NotNull = notNull
                        Me.DefaultValue = defaultValue
                        Me.IsPrimaryKey = isPrimaryKey
                        Me.AutoIncrement = autoIncrement
                        Me.Comment = comment
                    End Sub

                    ''' <summary>
                    ''' The MySQL column type. A key column of an unbounded type (TEXT, BLOB, or
                    ''' VARCHAR over 255) becomes VARCHAR(255), since MySQL cannot key it whole.
                    ''' </summary>
                    Public ReadOnly Property SqlType As String
                        Get
                            Dim t As String
                            Select Case Type
                                ' Several vocabularies collapse onto one SQL type; for example,
                                ' _Bool, BLEANO, tinyint_1 and TYPE_BOOLEAN all give TINYINT(1).
                                Case FieldType._Bool, FieldType.BLEANO, FieldType.tinyint_1, FieldType.TYPE_BOOLEAN : t = "TINYINT(1)"
                                Case FieldType.BYTE : t = "TINYINT UNSIGNED"
                                Case FieldType._SmallInt, FieldType.SMALLINT, FieldType.TYPE_SMALLINT : t = "SMALLINT"
                                Case FieldType.SMALLINT_UN : t = "SMALLINT UNSIGNED"
                                Case FieldType._Int, FieldType.INTEGER, FieldType.int, FieldType.TYPE_INTEGER : t = "INT"
                                Case FieldType.int_11 : t = "INT(11)"
                                Case FieldType.INTEGER_UN : t = "INT UNSIGNED"
                                Case FieldType.BIGINT, FieldType.TYPE_BIGINT, FieldType.Long : t = "BIGINT"
                                Case FieldType.BIGINT_UN, FieldType.TYPE_BIGINT_UNSIGNED : t = "BIGINT UNSIGNED"
                                Case FieldType._Decimal : t = "DECIMAL(18,2)"
                                Case FieldType.decimal : t = "DECIMAL(10,0)"
                                Case FieldType.decimal_10_2 : t = "DECIMAL(10,2)"
                                Case FieldType.Money : t = "DECIMAL(19,4)"
                                Case FieldType.TYPE_DOUBLE : t = "DOUBLE"
                                Case FieldType.date : t = "DATE"
                                Case FieldType._DateTime, FieldType.DATETIME, FieldType.TYPE_DATETIME : t = "DATETIME"
                                Case FieldType._Timestamp, FieldType.TIMESTAMP, FieldType.TYPE_TIMESTAMP : t = "TIMESTAMP"
                                ' 36 is the length of a GUID written with hyphens.
                                Case FieldType.UNIQUEIDENTIFIER : t = "VARCHAR(36)"
                                Case FieldType.varchar_45 : t = "VARCHAR(45)"
                                Case FieldType.varchar_50 : t = "VARCHAR(50)"
                                Case FieldType.varchar_100 : t = "VARCHAR(100)"
                                ' The plain text names, CHAR included, all become VARCHAR(255).
                                Case FieldType._Text, FieldType._GermanText, FieldType._IntText, FieldType.VARCHAR, FieldType.CHAR, FieldType.varchar_255, FieldType.TYPE_VARCHAR_255 : t = "VARCHAR(255)"
                                Case FieldType._Password, FieldType.TYPE_VARCHAR_1000 : t = "VARCHAR(1000)"
                                Case FieldType.TYPE_VARCHAR_4096 : t = "VARCHAR(4096)"
                                Case FieldType.TEXT, FieldType.TYPE_TEXT : t = "TEXT"
                                Case FieldType.MediumText, FieldType.TYPE_MEDIUMTEXT : t = "MEDIUMTEXT"
                                Case FieldType.TYPE_LONGTEXT : t = "LONGTEXT"
                                Case FieldType._Binary, FieldType.LONGBLOB, FieldType.Blob : t = "LONGBLOB"
                                ' Every named member is mapped above, so only a value outside
                                ' them, such as one cast from an integer, ends here.
                                Case Else : Throw New NotSupportedException("FieldType " & Type.ToString)
                            End Select
                            ' Example: a key of TYPE_TEXT gives TEXT, which ends in TEXT and
                            ' becomes VARCHAR(255); the same type without the key flag stays TEXT.
                            ' VARCHAR(1000) and VARCHAR(4096) keys are cut down in the same way.
                            If IsPrimaryKey AndAlso (t.EndsWith("TEXT") OrElse t.EndsWith("BLOB") OrElse t = "VARCHAR(1000)" OrElse t = "VARCHAR(4096)") Then t = "VARCHAR(255)"
                            Return t
                        End Get
                    End Property

                    ''' <summary>The column clause of CREATE TABLE / ADD COLUMN.</summary>
                    Public Function ColumnDefinition() As String
                        ' The type is read once, so the default checks below see the key-shortened
                        ' type; a TEXT key checks as VARCHAR(255) and gets no TEXT-specific
                        ' handling.
                        Dim t As String = SqlType
                        Dim s As New StringBuilder(Q(Name) & " " & t)
                        ' Being a key forces NOT NULL even when NotNull is False.
                        s.Append(If(NotNull OrElse IsPrimaryKey, " NOT NULL", " NULL"))
                        ' Comparing with the final type means that only TIMESTAMP columns get the
                        ' automatic current-time default and update.
                        If t = "TIMESTAMP" Then
                            s.Append(" DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP")
                        ElseIf AutoIncrement Then
                            ' AUTO_INCREMENT leaves out any DefaultValue, since only one branch of
                            ' this chain applies.
                            s.Append(" AUTO_INCREMENT")
                        ElseIf DefaultValue > "" Then
                            ' The default is always written as a quoted literal; for example, "5"
                            ' gives DEFAULT '5'.
                            s.Append(" DEFAULT " & Literal(DefaultValue))
                        ElseIf NotNull AndAlso Not IsPrimaryKey AndAlso Not t.StartsWith("DATE") Then
                            ' a required column without a default still lets rows be added without it
                            s.Append(If(t.Contains("CHAR") OrElse t.EndsWith("TEXT") OrElse t.EndsWith("BLOB"), " DEFAULT ''", " DEFAULT 0"))
                        End If
                        ' The comment is escaped the same way as the default.
                        If Comment > "" Then s.Append(" COMMENT " & Literal(Comment))
                        Return s.ToString
                    End Function

                    ''' <summary>
                    ''' Backslashes are doubled before quotes, so the added quote characters are not
                    ''' escaped again; for example, it's a\b becomes 'it''s a\\b'.
                    ''' </summary>
                    Private Shared Function Literal(value As String) As String
                        Return "'" & value.Replace("\", "\\").Replace("'", "''") & "'"
                    End Function
                End Class

                ''' <summary>Column names of the table in order; empty when the table does not exist.</summary>
                Friend Shared Function GetColumns(table As String) As List(Of String)
                    ' The table name is bound as a parameter and looked up only in the schema of
                    ' the connection's current database.
                    Return ReadNames("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME=@t ORDER BY ORDINAL_POSITION", table)
                End Function

                ''' <summary>The primary key columns of the table in key order.</summary>
                Public Shared Function GetPrimaryKeys(table As String) As List(Of String)
                    ' MySQL names the primary key constraint PRIMARY, and ORDINAL_POSITION here
                    ' gives each column's position within the key.
                    Return ReadNames("SELECT COLUMN_NAME FROM information_schema.KEY_COLUMN_USAGE WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME=@t AND CONSTRAINT_NAME='PRIMARY' ORDER BY ORDINAL_POSITION", table)
                End Function

                ''' <summary>Makes keys (in this order) the primary key of the table, replacing any other.</summary>
                Public Shared Sub AddPrimaryKeys(table As String, keys As List(Of String))
                    ' The columns are backquoted and keep the order of the list, which becomes the
                    ' key order.
                    Dim cols As String = String.Join(",", keys.Select(Function(k) Q(k)))
                    ' DROP is added only when a key exists, because dropping a missing primary key
                    ' makes the ALTER fail; both changes then run in one statement.
                    Dim drop As String = If(GetPrimaryKeys(table).Count > 0, "DROP PRIMARY KEY, ", "")
                    ExecuteCommand(String.Format("ALTER TABLE {0} {1}ADD PRIMARY KEY ({2})", table, drop, cols))
                End Sub

                ''' <summary>
                ''' Each call opens its own connection and returns the first column of every row as
                ''' a string, in the order the query sorts them.
                ''' </summary>
                Private Shared Function ReadNames(sql As String, table As String) As List(Of String)
                    Dim names As New List(Of String)
                    Using conn As MySqlConnection = OpenConnection()
                        Using cmd As MySqlCommand = NewCommand(conn, sql)
                            ' The name @t is shared by both queries that call this.
                            AddParam(cmd, "@t", table)
                            Using r As MySqlDataReader = cmd.ExecuteReader()
                                While r.Read()
                                    names.Add(r.GetString(0))
                                End While
                            End Using
                        End Using
                    End Using
                    Return names
                End Function

            End Class

        End Class

        ''' <summary>
        ''' CheckDBTable rejects these descriptors with NotSupportedException, so they are never
        ''' turned into SQL.
        ''' </summary>
        Public Class OleDB

            ''' <summary>
            ''' Base of the Access table checks (HelpersAutoprov.Queries.CheckDB.OleDB). Access is not
            ''' used by this server; the fields only describe the columns.
            ''' </summary>
            Public Class CheckDB

                Public Enum FieldType
                    ' Queries.CheckDB.OleDB.ProvisioningAndPoll.vb
                    BIGINT
                    BLOB
                    BOOL
                    [CHAR]
                    [DATE]
                    IDENTITY
                    INT
                    MEMO
                    NUMERIC
                    TEXT
                    ' CheckDB.vb
                    [Boolean]
                    DateTime
                    ExternGUID
                    [Integer]
                    [Long]
                    LongChar
                    ShortText
                    Yesno
                End Enum

                ''' <summary>
                ''' The Access description holds only name, type, default and key flag, with no
                ''' position or NULL rule.
                ''' </summary>
                Public Class TableField
                    Public Property Name As String
                    Public Property Type As FieldType
                    Public Property DefaultValue As String
                    Public Property IsPrimaryKey As Boolean

                    ''' <summary>
                    ''' Every argument is required here, unlike the MySQL field.
                    ''' </summary>
                    Public Sub New(name As String, type As FieldType, defaultValue As String, isPrimaryKey As Boolean)
                        Me.Name = name
                        Me.Type = type
                        Me.DefaultValue = defaultValue
                        Me.IsPrimaryKey = isPrimaryKey
                    End Sub
                End Class

            End Class

        End Class

        ''' <summary>
        ''' Like the Access classes, these descriptors are rejected by CheckDBTable.
        ''' </summary>
        Public Class SQLite

            ''' <summary>
            ''' Base of the SQLite table checks (HelpersAutoprov.Queries.CheckDB.SQLite). SQLite is not
            ''' used by this server; the fields only describe the columns.
            ''' </summary>
            Public Class CheckDB

                Public Enum FieldType
                    ' Queries.CheckDB.SQLite.ProvisioningAndPoll.vb
                    [Date]
                    Int32
                    Text
                    ' Queries_Ninja.vb
                    Fblob
                    Finteger
                    Freal
                    Ftext
                End Enum

                Public Class TableField
                    Public Property Name As String
                    Public Property Type As FieldType
                    Public Property DefaultValue As String
                    Public Property IsPrimaryKey As Boolean
                    Public Property AutoIncrement As Boolean

                    ''' <summary>
                    ''' All five values are required; AutoIncrement is stored but not read by
                    ''' anything here.
                    ''' </summary>
                    Public Sub New(name As String, type As FieldType, defaultValue As String, isPrimaryKey As Boolean, autoIncrement As Boolean)
                        Me.Name = name
                        Me.Type = type
                        Me.DefaultValue = defaultValue
                        Me.IsPrimaryKey = isPrimaryKey
                        Me.AutoIncrement = autoIncrement
                    End Sub
                End Class

            End Class

        End Class

    End Class

End Namespace
