' Keeps a SQLite database file of codes, areas, zones and routers, and reads and writes rows in it
' for the rest of the program. The constructor checks for the file and, only when it is absent,
' runs CreateDatabase and then CreateTables to build an empty file holding the three tables and
' their indexes. The class holds no state: every method takes the database path, opens its own
' connection, runs one statement or a short fixed sequence, and closes it before returning. Read
' methods load whole tables into DataTables, while insert and update methods bind values as named
' parameters. Every failure is logged and rethrown as a plain Exception whose message is prefixed
' with the class and method name, so callers see only the message text and not the original
' exception type.
Imports System.Data.SQLite
Imports System.IO
Imports HSCF

''' <summary>
''' No fields are kept between calls, so two instances pointed at the same path act on the same
''' file, and the path given to the constructor is not remembered for later calls.
''' </summary>
Public Class DBConfig

#Region "create tables"
    ''' <summary>
    ''' IF NOT EXISTS lets this statement run against a file that already has the table. The column
    ''' order here fixes the column order that GetCodeList returns through "select *".
    ''' </summary>
    Public Const DBTABLE_CODES = "CREATE  TABLE  IF NOT EXISTS ""main"".""codes"" (""id"" INTEGER PRIMARY KEY  AUTOINCREMENT NOT NULL  UNIQUE  DEFAULT 1, ""codeNum"" INTEGER NOT NULL , ""name"" VARCHAR NOT NULL , ""description"" VARCHAR NOT NULL ,""code"" INTEGER NOT NULL , ""authority"" VARCHAR NOT NULL)"
    ''' <summary>
    ''' The areas table stores lastUpdated as free text, so whatever string InsertArea receives is
    ''' stored unchanged and no date format is enforced.
    ''' </summary>
    Public Const DBTABLE_AREAS = "CREATE  TABLE  IF NOT EXISTS ""main"".""areas"" (""id"" INTEGER PRIMARY KEY  AUTOINCREMENT NOT NULL  UNIQUE  DEFAULT 1, ""areaNum"" INTEGER NOT NULL , ""dvRef"" INTEGER NOT NULL, ""name"" VARCHAR NOT NULL, ""lastUpdated"" VARCHAR NOT NULL)"
    ''' <summary>
    ''' area_id is a plain INTEGER with no REFERENCES clause, so SQLite does not check it against
    ''' areas.id and accepts any number.
    ''' </summary>
    Public Const DBTABLE_ZONES = "CREATE  TABLE  IF NOT EXISTS ""main"".""zones"" (""id"" INTEGER PRIMARY KEY  AUTOINCREMENT NOT NULL  UNIQUE  DEFAULT 1, ""zoneNum"" INTEGER NOT NULL , ""annotation"" VARCHAR NOT NULL , ""name"" VARCHAR NOT NULL ,""type"" VARCHAR NOT NULL , ""area_id"" INTEGER NOT NULL)"

    ''' <summary>
    ''' Unlike the table statements, these index statements have no IF NOT EXISTS, so they succeed
    ''' only once per file. A second run of CreateTables on the same file stops here with an
    ''' "already exists" error.
    ''' </summary>
    Public Const IDX_ZONES = "CREATE UNIQUE INDEX ""main"".""idx_zones_id"" ON ""zones"" (""id"" ASC)"
    Public Const IDX_AREAS = "CREATE UNIQUE INDEX ""main"".""idx_areas_id"" ON ""areas"" (""id"" ASC)"
#End Region

    ''' <summary>
    ''' Only the existence of the file is checked. An existing file is used as it is, even if it
    ''' lacks the tables, and a missing file gets a fresh schema.
    ''' </summary>
    Public Sub New(ByVal db As String)
        Try
            Dim dbfileinfo As New FileInfo(db)
            ' The order matters: CreateDatabase makes the directory and the empty file, and
            ' CreateTables then adds the schema to that file.
            If Not dbfileinfo.Exists Then
                CreateDatabase(db)
                CreateTables(db)
            End If
        Catch ex As System.Exception
            ' Only ex.Message is carried into the new exception, so the inner exception and its
            ' stack trace are not attached.
            Throw New Exception("DBConfig New(): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row from the named table in one DELETE statement and leaves the table and its
    ''' indexes in place. Because DELETE does not reset SQLite's AUTOINCREMENT counter, rows
    ''' inserted afterwards get ids that continue past the largest id the table ever held.
    ''' </summary>
    Public Sub TruncateTable(ByVal db As String, ByVal tablename As String)
        Dim sConn As SQLiteConnection
        Dim sql As String
        Dim command As SQLiteCommand
        Dim ires As Integer
        ' The name is wrapped in double quotes as an identifier, and each embedded quote is
        ' doubled. For example, the name zones becomes "zones", and a"b becomes "a""b", so the
        ' name cannot end the quoted identifier early.
        sql = "delete from """ & Replace(tablename, """", """""") & """;"

        Try
            Util.Log("TruncateTable started.", Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("TruncateTable - " & sql, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("TruncateTable " & tablename, Util.LogType.LOG_TYPE_DEBUG)
            ' The connection string is read-write, unlike the list methods, because DELETE needs
            ' write access.
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()

            command = sConn.CreateCommand
            command.Connection = sConn
            ' CommandTimeout is in seconds, so the statement waits at most 3 seconds, for example
            ' on a lock held by another connection.
            command.CommandTimeout = 3
            command.CommandText = sql
            Util.Log("TruncateTable prepared...", Util.LogType.LOG_TYPE_DEBUG)
            ' ExecuteNonQuery returns the number of rows deleted. That count is kept in ires but
            ' is not logged or returned.
            ires = command.ExecuteNonQuery()

        Catch ex As Exception
            Util.Log("TruncateTable Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: TruncateTable " & ex.Message)
        Finally
            ' Either object can still be Nothing when the Finally block runs, for example when the
            ' path cannot be opened, so each is checked before it is disposed.
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Dispose()
            Util.Log("TruncateTable finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one zone row. The id is filled in by AUTOINCREMENT and is not returned to the caller,
    ''' so GetZoneList is the way to learn it. The single insert runs inside a transaction that the
    ''' Finally block commits whenever the transaction was started.
    ''' </summary>
    Public Sub InsertZone(ByVal db As String, ByVal zoneNum As Integer, ByVal annotation As String, ByVal name As String, ByVal type As String, ByVal area_id As Integer)
        Dim sConn As SQLiteConnection
        Dim sql As String
        Dim command As SQLiteCommand
        Dim ires As Integer
        Dim t As SQLiteTransaction
        ' The @ names in this text must match the names passed to AddWithValue below. Values are
        ' bound as parameters, so quotes in annotation or name need no escaping.
        sql = "insert into zones (zoneNum,annotation,name,type,area_id) values (@zonenum,@annotation,@name,@type,@area_id);"

        Try
            Util.Log("InsertZone started.", Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("InsertZone - " & sql, Util.LogType.LOG_TYPE_DEBUG)
            ' Every value is written to the debug log as it is, including free text such as
            ' annotation and name.
            Util.Log("InsertZone " & zoneNum & "," & annotation & "," & name & "," & type & "," & area_id, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            t = sConn.BeginTransaction

            command = sConn.CreateCommand
            command.Connection = sConn
            command.CommandTimeout = 3
            command.CommandText = sql
            command.Parameters.AddWithValue("@zonenum", zoneNum)
            command.Parameters.AddWithValue("@annotation", annotation)
            command.Parameters.AddWithValue("@name", name)
            command.Parameters.AddWithValue("@type", type)
            command.Parameters.AddWithValue("@area_id", area_id)

            Util.Log("InsertZone writing...", Util.LogType.LOG_TYPE_DEBUG)
            ires = command.ExecuteNonQuery()
            Util.Log("InsertZone i=" & ires, Util.LogType.LOG_TYPE_DEBUG)
        Catch ex As Exception
            Util.Log("InsertZone Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: InsertCode " & ex.Message)
        Finally
            ' Commit runs in the Finally block, after the Catch block has logged and wrapped any
            ' exception. It comes before the transaction and the connection are disposed, because
            ' a transaction cannot be committed once its connection is gone.
            If Not t Is Nothing Then t.Commit()
            If Not t Is Nothing Then t.Dispose()
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Dispose()
            Util.Log("InsertZone finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Returns every zone row, with columns in the order given by DBTABLE_ZONES. When the table has
    ''' no rows, the DataTable still has its columns and zero rows.
    ''' </summary>
    Public Function GetZoneList(ByVal db As String) As DataTable
        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim codeList As New DataTable


        Try
            Util.Log("GetZoneList " & db, Util.LogType.LOG_TYPE_DEBUG)
            ' Read Only=True opens the file without write access. SQLite does not create a file in
            ' that mode, so a missing path makes Open throw instead of leaving an empty database
            ' behind.
            sConn = New SQLiteConnection("Data Source=" & db & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from zones"
            command = New SQLiteCommand(sql, sConn)
            Util.Log("GetZoneList " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()
            ' Load reads every row into memory before the Finally block closes the reader and
            ' connection, so the returned DataTable stays usable after the connection is gone.
            codeList.Load(rs)


        Catch ex As Exception
            Util.Log("GetZoneList " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetZoneList " & ex.Message)
        Finally
            ' The reader is closed before its command and connection are released.
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetZoneList finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return codeList
    End Function

    ''' <summary>
    ''' Adds one row to codes in the same way InsertZone adds a zone: parameters are bound by name,
    ''' the insert runs in a transaction that is committed in the Finally block, and the new id is
    ''' not returned.
    ''' </summary>
    Public Sub InsertCode(ByVal db As String, ByVal codeNum As Integer, ByVal name As String, ByVal description As String, ByVal code As Integer, ByVal authority As String)
        Dim sConn As SQLiteConnection
        Dim sql As String
        Dim command As SQLiteCommand
        Dim ires As Integer
        Dim t As SQLiteTransaction

        ' The parameter name @codenum is lowercase, while the column is codeNum. Only the
        ' parameter spelling has to match the AddWithValue call, because SQLite column names are
        ' not case-sensitive.
        sql = "insert into codes (codeNum,name,description,code,authority) values (@codenum,@name,@description,@code,@authority);"

        Try
            Util.Log("InsertCode started.", Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("InsertCode - " & sql, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("InsertCode " & codeNum & "," & name & "," & description & "," & code & "," & authority, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            t = sConn.BeginTransaction

            command = sConn.CreateCommand
            command.Connection = sConn
            command.CommandTimeout = 3
            command.CommandText = sql
            command.Parameters.AddWithValue("@codenum", codeNum)
            command.Parameters.AddWithValue("@name", name)
            command.Parameters.AddWithValue("@description", description)
            command.Parameters.AddWithValue("@code", code)
            command.Parameters.AddWithValue("@authority", authority)

            Util.Log("InsertCode writing...", Util.LogType.LOG_TYPE_DEBUG)
            ires = command.ExecuteNonQuery()
            Util.Log("InsertCode i=" & ires, Util.LogType.LOG_TYPE_DEBUG)
        Catch ex As Exception
            Util.Log("InsertCode Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: InsertCode " & ex.Message)
        Finally
            If Not t Is Nothing Then t.Commit()
            If Not t Is Nothing Then t.Dispose()
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Dispose()
            Util.Log("InsertCode finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole codes table as a DataTable, following the same read-only connection and
    ''' full Load pattern as GetZoneList.
    ''' </summary>
    Public Function GetCodeList(ByVal db As String) As DataTable
        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim codeList As New DataTable


        Try
            Util.Log("GetCodeList " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from codes"
            command = New SQLiteCommand(sql, sConn)
            Util.Log("GetCodeList " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()
            codeList.Load(rs)


        Catch ex As Exception
            Util.Log("GetCodeList " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetCodeList " & ex.Message)
        Finally
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetCodeList finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return codeList
    End Function
    ''' <summary>
    ''' Adds one area row with the same transaction and parameter pattern as InsertZone. dvRef is
    ''' stored as an integer and lastUpdated as the exact string given.
    ''' </summary>
    Public Sub InsertArea(ByVal db As String, ByVal areaNum As Integer, ByVal dvRef As Integer, ByVal name As String, ByVal lastUpdated As String)
        Dim sConn As SQLiteConnection
        Dim sql As String
        Dim command As SQLiteCommand
        Dim ires As Integer
        Dim t As SQLiteTransaction

        sql = "insert into areas (areaNum,dvRef,name,lastUpdated) values (@areanum,@dvRef,@name,@lastUpdated);"

        Try
            Util.Log("InsertArea started.", Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("InsertArea - " & sql, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("InsertArea " & areaNum & "," & dvRef & "," & name & "," & lastUpdated, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            t = sConn.BeginTransaction

            command = sConn.CreateCommand
            command.Connection = sConn
            command.CommandTimeout = 3
            command.CommandText = sql
            command.Parameters.AddWithValue("@areanum", areaNum)
            command.Parameters.AddWithValue("@dvRef", dvRef)
            command.Parameters.AddWithValue("@name", name)
            command.Parameters.AddWithValue("@lastUpdated", lastUpdated)

            Util.Log("InsertArea writing...", Util.LogType.LOG_TYPE_DEBUG)
            ires = command.ExecuteNonQuery()
            Util.Log("InsertArea i=" & ires, Util.LogType.LOG_TYPE_DEBUG)
        Catch ex As Exception
            Util.Log("InsertArea Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: InsertArea " & ex.Message)
        Finally
            If Not t Is Nothing Then t.Commit()
            If Not t Is Nothing Then t.Dispose()
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Dispose()
            Util.Log("InsertCode finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the whole areas table, with columns in the order id, areaNum, dvRef, name,
    ''' lastUpdated as set by DBTABLE_AREAS.
    ''' </summary>
    Public Function GetAreaList(ByVal db As String) As DataTable
        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim codeList As New DataTable


        Try
            Util.Log("GetAreaList " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from areas"
            command = New SQLiteCommand(sql, sConn)
            Util.Log("GetAreaList " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()
            codeList.Load(rs)


        Catch ex As Exception
            Util.Log("GetAreaList " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetAreaList " & ex.Message)
        Finally
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetAreaList finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return codeList
    End Function
    ''' <summary>
    ''' Rebuilds the database file so that space freed by deletes, such as TruncateTable or
    ''' DeleteRouter, is given back. It needs a read-write connection. No transaction is opened
    ''' here, because SQLite refuses to run VACUUM inside one. The function sets no return value, so
    ''' callers get Nothing.
    ''' </summary>
    Public Function Vacuum(ByVal db As String)
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing

        Try
            Util.Log("Vacuum " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            command = New SQLiteCommand(sConn)
            command.CommandText = "VACUUM"
            command.ExecuteNonQuery()
        Catch ex As Exception
            Util.Log("Vacuum Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig Vacuum " & ex.Message)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("Vacuum finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

    End Function

    ''' <summary>
    ''' Sets parentdeviceref on the router row whose id matches. The id passed in is returned
    ''' whether or not a row matched, because the affected-row count from ExecuteNonQuery is
    ''' ignored, so an unknown id fails silently.
    ''' </summary>
    Public Function UpdateRouterParentDeviceRef(ByVal db As String, ByVal id As Integer, ByVal dref As Integer) As Integer
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim rid As Integer = id

        Try
            Util.Log("UpdateRouterParentDeviceRef " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            ' The update runs in autocommit mode because no transaction is opened, so the change
            ' is saved as soon as ExecuteNonQuery returns.
            command = New SQLiteCommand("update routers set parentdeviceref=@d where id=@id", sConn)
            command.Parameters.AddWithValue("@d", dref)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("UpdateRouterParentDeviceRef " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("UpdateRouterParentDeviceRef " & dref & "," & id, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
        Catch ex As Exception
            Util.Log("UpdateRouterParentDeviceRef Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: UpdateRouterParentDeviceRef " & ex.Message)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("UpdateRouterParentDeviceRef finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function

    ''' <summary>
    ''' This overload updates router, ipaddress, username and updatefrequency but leaves the
    ''' password column as stored. Callers can therefore change the other fields without reading or
    ''' resending the password. Like the other updates, it returns the id it was given.
    ''' </summary>
    Public Function UpdateRouterById(ByVal db As String, ByVal id As Integer, ByVal router As String, ByVal ipaddress As String, ByVal username As String, ByVal updatefrequency As Integer) As Integer
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim rid As Integer = id

        Try
            Util.Log("UpdateRotuerById(2) " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            command = New SQLiteCommand("update routers set router=@r,ipaddress=@i,username=@u,updatefrequency=@uf where id=@id", sConn)
            command.Parameters.AddWithValue("@r", router)
            command.Parameters.AddWithValue("@i", ipaddress)
            command.Parameters.AddWithValue("@u", username)
            command.Parameters.AddWithValue("@uf", updatefrequency)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("UpdateRouterById(2) " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            ' The fixed xxxxx stands where the password would appear, so log lines from both
            ' overloads have the same field layout and no password value is written.
            Util.Log("UpdateRouterById(2) " & router & "," & ipaddress & "," & username & ",xxxxx," & updatefrequency & "," & id, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
        Catch ex As Exception
            Util.Log("UpdateRouterById(2) Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: UpdateRouterById(2) " & ex.Message)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("UpdateRouterById(2) finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function

    ''' <summary>
    ''' Same as the overload above, but password is also overwritten with the value given. An empty
    ''' string is stored as an empty string, not skipped.
    ''' </summary>
    Public Function UpdateRouterById(ByVal db As String, ByVal id As Integer, ByVal router As String, ByVal ipaddress As String, ByVal username As String, ByVal password As String, ByVal updatefrequency As Integer) As Integer
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim rid As Integer = id

        Try
            Util.Log("UpdateRotuerById(1) " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            command = New SQLiteCommand("update routers set router=@r,ipaddress=@i,username=@u,password=@p,updatefrequency=@uf where id=@id", sConn)
            command.Parameters.AddWithValue("@r", router)
            command.Parameters.AddWithValue("@i", ipaddress)
            command.Parameters.AddWithValue("@u", username)
            command.Parameters.AddWithValue("@p", password)
            command.Parameters.AddWithValue("@uf", updatefrequency)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("UpdateRouterById(1) " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            ' The password is bound to @p above but is replaced by xxxxx in this log line.
            Util.Log("UpdateRouterById(1) " & router & "," & ipaddress & "," & username & ",xxxxx," & updatefrequency & "," & id, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
        Catch ex As Exception
            Util.Log("UpdateRouterById(1) Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: UpdateRouterById(1) " & ex.Message)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("UpdateRouterById(1) finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function

    ''' <summary>
    ''' Looks up one router row by id on a read-only connection and copies column 0 into the return
    ''' value and column 1 into r. Columns are taken by position from "select *", so their meaning
    ''' depends on the column order of the routers table. When no row matches, r keeps whatever
    ''' value the caller passed in and the id given is returned.
    ''' </summary>
    Public Function GetRouterById( _
        ByVal s As String, ByVal id As Integer, ByRef r As String) As Integer

        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim rid As Integer = id

        Try
            Util.Log("GetRouterById " & s, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & s & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from routers where id=@id"
            command = New SQLiteCommand(sql, sConn)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("GetRouterById " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("GetRouterById " & id, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()


            ' HasRows is checked first, so Read and the column access run only when a row exists.
            ' With no row, rs(0) would throw.
            If rs.HasRows Then
                rs.Read()
                ' The column value is turned into a string and then converted back to Integer on
                ' assignment. For example, a stored id of 7 becomes "7" and then 7.
                rid = rs(0).ToString
                r = rs(1).ToString
            End If
            Util.Log("GetRotuerById " & rid & "," & r & ",,xxxxx,", Util.LogType.LOG_TYPE_DEBUG)

        Catch ex As Exception
            Util.Log("GetRouterById Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetRouterById " & ex.Message)
        Finally
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetRouterById finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function

    ''' <summary>
    ''' Reads one router row and hands columns 0 to 6 back by position: the id as the return value
    ''' and columns 1 to 6 into the ByRef arguments in the order r, i, u, p, uf, d. uf and d are
    ''' converted from the column's string form to Integer. A NULL in either column gives an empty
    ''' string, which fails that conversion, and the failure is rethrown as a DBConfig exception.
    ''' </summary>
    Public Function GetRouterById( _
        ByVal s As String, ByVal id As Integer, _
        ByRef r As String, ByRef i As String, ByRef u As String, ByRef p As String, _
        ByRef uf As Integer, ByRef d As Integer) As Integer

        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim rid As Integer = id

        Try
            Util.Log("GetRouterById " & s, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & s & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from routers where id=@id"
            command = New SQLiteCommand(sql, sConn)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("GetRouterById " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("GetRouterById " & id, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()


            ' As in the shorter overload, the ByRef arguments are assigned only when a row is
            ' found. Otherwise they keep the caller's values.
            If rs.HasRows Then
                rs.Read()
                rid = rs(0).ToString
                r = rs(1).ToString
                i = rs(2).ToString
                u = rs(3).ToString
                p = rs(4).ToString
                uf = rs(5).ToString
                d = rs(6).ToString
            End If
            ' The password read into p is left out of the log line and replaced by xxxxx.
            Util.Log("GetRotuerById " & rid & "," & r & "," & i & "," & u & ",xxxxx," & uf & "," & d, Util.LogType.LOG_TYPE_DEBUG)

        Catch ex As Exception
            Util.Log("GetRouterById Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetRouterById " & ex.Message)
        Finally
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetRouterById finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function

    ''' <summary>
    ''' Deletes the router row and then every events row whose router_id equals the same id, using
    ''' two statements on one connection. No transaction spans them, so each delete is saved on its
    ''' own, and a failure in the second leaves the router row already removed. The id passed in is
    ''' returned.
    ''' </summary>
    Public Function DeleteRouter(ByVal db As String, ByVal id As Integer) As Integer
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim rid As Integer = id

        Try
            Util.Log("DeleteRouter " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            command = New SQLiteCommand("delete from routers where id=@id", sConn)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("DeleteRouter " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            Util.Log("DeleteRouter " & id, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
            ' The first command is disposed here, before the variable is pointed at the second
            ' command, because the Finally block can only dispose whichever command the variable
            ' holds last.
            command.Dispose()

            command = New SQLiteCommand("delete from events where router_id=@id", sConn)
            command.Parameters.AddWithValue("@id", id)
            Util.Log("DeleteRouter " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()

        Catch ex As Exception
            Util.Log("DeleteRouter Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: DeleteRouter " & ex.Message)
        Finally
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("DeleteRouter finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return rid
    End Function
    ''' <summary>
    ''' Returns every router row, with password included, as a DataTable. It uses the same read-only
    ''' connection and full Load as the other list methods.
    ''' </summary>
    Public Function GetRouterList(ByVal db As String) As DataTable

        Dim sConn As SQLiteConnection = Nothing
        Dim sql As String
        Dim command As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader
        Dim routerList As New DataTable


        Try
            Util.Log("GetRouterList " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & "; Version=3; Read Only=True")
            sConn.Open()
            sql = "select * from routers"
            command = New SQLiteCommand(sql, sConn)
            Util.Log("GetRouterList " & command.CommandText, Util.LogType.LOG_TYPE_DEBUG)
            rs = command.ExecuteReader()
            routerList.Load(rs)


        Catch ex As Exception
            Util.Log("GetRouterList " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: GetRouterList " & ex.Message)
        Finally
            If Not rs Is Nothing Then rs.Close()
            If Not rs Is Nothing Then rs = Nothing
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("GetRouterList finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try

        Return routerList
    End Function

    ''' <summary>
    ''' Runs five statements on one connection in a fixed order: the three tables first, then the
    ''' two indexes, since an index can only be built on a table that already exists. Each command
    ''' is disposed before the next is created, and the last one is left for the Finally block. The
    ''' statements are not wrapped in a transaction, so if an index fails, the tables created before
    ''' it remain.
    ''' </summary>
    Public Sub CreateTables(ByVal db As String)
        Dim sConn As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Try
            Util.Log("CreateTables " & db, Util.LogType.LOG_TYPE_DEBUG)
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            sConn.Open()
            command = New SQLiteCommand(sConn)
            command.CommandText = DBTABLE_CODES
            Util.Log("CreateTables " & DBTABLE_CODES, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
            command.Dispose()

            command = New SQLiteCommand(sConn)
            command.CommandText = DBTABLE_AREAS
            Util.Log("CreateTables " & DBTABLE_AREAS, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
            command.Dispose()

            command = New SQLiteCommand(sConn)
            command.CommandText = DBTABLE_ZONES
            Util.Log("CreateTables " & DBTABLE_ZONES, Util.LogType.LOG_TYPE_DEBUG)
            command.ExecuteNonQuery()
            command.Dispose()


            ' The zones index is built on id, the AUTOINCREMENT primary key set in DBTABLE_ZONES.
            command = New SQLiteCommand(sConn)
            Util.Log("CreateTables " & IDX_ZONES, Util.LogType.LOG_TYPE_DEBUG)
            command.CommandText = IDX_ZONES
            command.ExecuteNonQuery()
            command.Dispose()


            command = New SQLiteCommand(sConn)
            Util.Log("CreateTables " & IDX_AREAS, Util.LogType.LOG_TYPE_DEBUG)
            command.CommandText = IDX_AREAS
            command.ExecuteNonQuery()

        Catch ex As Exception
            Util.Log("CreateTables Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: CreateTables " & ex.Message)
        Finally
            ' When any statement fails, the command that was running is still in the variable, so
            ' this Dispose covers it.
            If Not command Is Nothing Then command.Dispose()
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("CreateTables finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a fresh, empty database file at the given path. An existing file there is deleted
    ''' first, so calling this on a database in use discards all of its data. A missing parent
    ''' directory is created. The file itself comes into being when the connection opens.
    ''' </summary>
    Public Sub CreateDatabase(ByVal db As String)
        Dim sConn As SQLiteConnection = Nothing
        Dim dbfileinfo As FileInfo
        Try
            dbfileinfo = New FileInfo(db)
            Util.Log("Create database File Exists " & dbfileinfo.Exists & "  " & db, Util.LogType.LOG_TYPE_DEBUG)
            ' The file is deleted before any connection opens it, so the new file does not keep
            ' pages or tables from the old one.
            If dbfileinfo.Exists Then dbfileinfo.Delete()
            ' FileInfo resolves a relative path to a full one, so DirectoryName here is a full
            ' path and CreateDirectory builds every missing level in one call.
            If Not Directory.Exists(dbfileinfo.DirectoryName) Then
                Directory.CreateDirectory(dbfileinfo.DirectoryName)
            End If
            sConn = New SQLiteConnection("Data Source=" & db & ";Version=3;")
            ' Opening a read-write connection to a path that does not exist makes SQLite create a
            ' zero-length file, which CreateTables then fills with the schema.
            sConn.Open()
        Catch ex As Exception
            Util.Log("CreateDatabase Exception --> " & ex.Message, Util.LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBConfig: CreateDatabase " & ex.Message)
        Finally
            ' Only the connection needs closing here. The FileInfo holds no open handle, so it is
            ' just released.
            dbfileinfo = Nothing
            If Not sConn Is Nothing Then sConn.Close()
            Util.Log("CreateDatabase finished.", Util.LogType.LOG_TYPE_DEBUG)
        End Try
    End Sub
End Class
