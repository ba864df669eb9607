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
        UseDatabase(db)
    End Sub

    ''' <summary>Points SQL2 at the database.</summary>
    Public Sub UseDatabase(db As String)
        SQL2.FallbackConnections = New List(Of SQL2.DB_Connection) From {New SQL2.DB_Connection(0, db, SQL2.dbTypes.MySql, ConnectionString(db))}
    End Sub

    ''' <summary>A fresh database with the full schema (licensing and intern requests enabled).</summary>
    Public Sub UseFreshSchema(db As String)
        UseFreshDatabase(db)
        HelpersAutoprov.Queries.CheckDB.CheckDbTables(HelpersAutoprov.XLicense.Enums.ServerType.Fallback, True, True)
    End Sub

    ''' <summary>Runs the SQL on the database; values are its parameters @p0, @p1, ...</summary>
    Public Function Query(db As String, sql As String, ParamArray values() As Object) As DataTable
        Using conn As New MySqlConnection(ConnectionString(db))
            conn.Open()
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    da.SelectCommand.Parameters.AddWithValue("p" & i, values(i))
                Next
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Adds a scheme (profile) with all its columns to the database's ninja_schemes (polled every
    ''' 10 minutes, no setup template, no ACS, no forced credentials); returns its new GUID.
    ''' </summary>
    Public Function InsertScheme(db As String, description As String, Optional isBrand As Boolean = True, Optional phoneId As String = "", Optional brandId As Integer = 100,
                                 Optional validUntil As String = "2099-01-01", Optional active As Integer = 1, Optional maxLicences As Integer = 5, Optional trialDays As Integer = 14) As String
        Dim guid As String = Common.NewGUID(32)
        Query(db, "INSERT INTO ninja_schemes (GUID, Description, active, isBrand, fetchUrlSequence, phoneId, disablePoll, priorPoll, pollTimer, pollIndex, brandId, setupTemplate, " &
                  "ACSActive, ACSServer, maxLicences, validUntil, trialDays, forceDisplayName, forceUsername, forceAuthUsername, forcePassword, Deleted) " &
                  "VALUES (@p0, @p1, @p2, @p3, 0, @p4, 0, 0, '10', 0, @p5, '', 0, '', @p6, @p7, @p8, 0, 0, 0, 0, 0)",
              guid, description, active, isBrand, phoneId, brandId, maxLicences, validUntil, trialDays)
        Return guid
    End Function

End Module
