Imports HelpersObnorelPublic
Imports MySqlConnector

''' <summary>
''' Points the library's SQL2 at a MariaDB test database on 127.0.0.1 (user autoprov, see
''' scripts/db.sh) and gives the tests plain SQL on it.
''' </summary>
Public Module TestDb

    Public Function ConnectionString(db As String) As String
        Return String.Format("Server=127.0.0.1;Port=3306;Database={0};Uid=autoprov;Pwd=autoprov;Convert Zero Datetime=True;Allow User Variables=True", db)
    End Function

    ''' <summary>Drops and creates the database, then points SQL2 at it.</summary>
    Public Sub UseFreshDatabase(db As String)
        Using conn As New MySqlConnection(ConnectionString(""))
            conn.Open()
            Using cmd As New MySqlCommand(String.Format("DROP DATABASE IF EXISTS `{0}`; CREATE DATABASE `{0}`", db), conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        SQL2.FallbackConnections = New List(Of SQL2.DB_Connection) From {New SQL2.DB_Connection(0, db, SQL2.dbTypes.MySql, ConnectionString(db))}
    End Sub

    ''' <summary>A fresh database with the full schema (licensing and intern requests enabled).</summary>
    Public Sub UseFreshSchema(db As String)
        UseFreshDatabase(db)
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
    End Sub

    Public Function Query(db As String, sql As String) As DataTable
        Using conn As New MySqlConnection(ConnectionString(db))
            conn.Open()
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(sql, conn)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

End Module
