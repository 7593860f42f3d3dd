' Keeps one MySQL connection for writing event rows, and can rebuild the database, its table and
' its account through the root login. The constructor stores six settings and calls Connect.
' Connect first tests the application login with CheckConnection, and runs createSchema over a
' root connection only if that test fails, then reopens gConn with the application login. Connect
' and Close set the shared gConnected flag; getMySQLVersion reconnects while it is clear, and
' DBLog writes nothing while it is clear.
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class DBUtil

    ''' <summary>
    ''' One connection reused by every method; its ConnectionString is swapped between logins, which
    ''' MySqlConnection only allows while the connection is closed.
    ''' </summary>
    Public gConn As New MySqlConnection
    Public gConnected As Boolean
    ''' <summary>
    ''' Format order is host, port, user, password, database; for example "localhost", "3306",
    ''' "hai", pw, "hspi" gives
    ''' "server=localhost;port=3306;uid=hai;pwd=pw;database=hspi;pooling=false". With pooling off,
    ''' each Open makes a fresh server connection.
    ''' </summary>
    Public gConnectionString_hai As String = "server={0};port={1};uid={2};pwd={3};database={4};pooling=false"
    ''' <summary>
    ''' Names no database, since it may not exist yet; the schema script selects it itself with USE.
    ''' </summary>
    Public gConnectionString_root As String = "server={0};port={1};uid=root;pwd={2};pooling=false"
    Dim gDbName As String
    Dim gDbHost As String
    Dim gDbPort As String
    Dim gDbUser As String
    Dim gDbPass As String
    Dim gDbRoot As String

    ''' <summary>
    ''' Runs as one multi-statement command and keeps an existing database, its EventLog rows and
    ''' its account, whose password it sets anew. {0} and {3} take the user, {1} and {4} the host,
    ''' {2} the password and {5} the database. The account may only add rows to EventLog.
    ''' </summary>
    Dim CREATEDBSCHEMA As String = "CREATE DATABASE IF NOT EXISTS `{5}`; USE `{5}`; CREATE TABLE IF NOT EXISTS EventLog (id INT UNSIGNED ZEROFILL NOT NULL AUTO_INCREMENT,eventTypeId SMALLINT,eventMsg VARCHAR(150) NULL,msgTime TIMESTAMP DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,PRIMARY KEY (id)); CREATE USER IF NOT EXISTS '{0}'@'{1}' IDENTIFIED BY '{2}'; ALTER USER '{0}'@'{1}' IDENTIFIED BY '{2}'; GRANT INSERT ON `{5}`.EventLog TO '{3}'@'{4}';"

    ''' <summary>
    ''' Stores the settings before connecting, because Connect and createSchema read them from the
    ''' fields.
    ''' </summary>
    Sub New(ByVal dbName As String, ByVal dbHost As String, ByVal dbport As String, ByVal dbUser As String, ByVal dbPass As String, ByVal dbRoot As String)
        gDbName = dbName : gDbHost = dbHost : gDbPort = dbport : gDbUser = dbUser : gDbPass = dbPass : gDbRoot = dbRoot
        Try
            Log("DBUtil: Connecting to MySQL...", LogType.LOG_TYPE_DEBUG)
            Connect()
        Catch ex As Exception
            Log("DBUtil: " & ex.Message, LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBUtil New: " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while gConnected is set, and leaves gConn as Nothing, so the next Connect builds a
    ''' new connection.
    ''' </summary>
    Public Sub Close()
        If gConnected Then
            If Not gConn Is Nothing Then
                gConn.Close()
                gConn.Dispose()
                gConn = Nothing
                gConnected = False
            End If
        End If
    End Sub

    Public Sub Dispose()
        Close()
    End Sub

    ''' <summary>
    ''' Quotes and backslashes are escaped so a value stays inside its single-quoted SQL literal.
    ''' </summary>
    Private Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value)
    End Function

    Public Function createSchema() As Boolean
        Dim q As MySqlCommand
        Try
            Log("DBUtil: createSchema: creating schema...", LogType.LOG_TYPE_DEBUG)
            ' The values are spliced inside quoted SQL literals, so each is escaped first, and the
            ' database name inside backquotes, which it doubles. Nothing becomes an empty string.
            q = New MySqlCommand(String.Format(CREATEDBSCHEMA, EscapeSql(gDbUser), EscapeSql(gDbHost), EscapeSql(gDbPass), EscapeSql(gDbUser), EscapeSql(gDbHost), Replace(gDbName, "`", "``")), gConn)
            ' The logged copy masks the password and is not escaped.
            Log("DBUtil: createSchema: " & String.Format(CREATEDBSCHEMA, gDbUser, gDbHost, "****", gDbUser, gDbHost, gDbName), LogType.LOG_TYPE_DEBUG)
            q.ExecuteNonQuery()
        Catch ex As Exception
            Log("DBUtil: createSchema: " & ex.Message, LogType.LOG_TYPE_DEBUG)
            Throw New Exception("DBUtil: createSchema: " & ex.Message)
        Finally
            If Not q Is Nothing Then
                q.Dispose()
            End If
        End Try
    End Function

    Public Function getMySQLVersion() As String
        Dim response As String = "Unable to get MySQL Version."
        Dim q As MySqlCommand
        Try
            ' If Connect fails here, gConnected stays clear and ExecuteScalar then throws, which
            ' ends in the wrapped exception below.
            Dim w As Boolean = Not gConnected
            If w Then Call Connect()
            q = New MySqlCommand("SELECT VERSION();", gConn)
            response = Convert.ToString(q.ExecuteScalar)
        Catch ex As Exception
            Throw New Exception("DBUtil: getMySQLVersion: " & ex.StackTrace)
        Finally
            Dim w As Boolean = Not q Is Nothing
            If w Then q.Dispose()
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Only tests the application login: it opens and closes gConn, so the connection is closed on
    ''' return, and any error is logged and read as False.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        CheckConnection = False
        Try
            Log("DBUtil: CheckConnection: start...", LogType.LOG_TYPE_DEBUG)
            gConn.ConnectionString = String.Format(gConnectionString_hai, gDbHost, gDbPort, gDbUser, gDbPass, gDbName)
            Log("DBUtil: opening database with ConnectionString=[" & String.Format(gConnectionString_hai, gDbHost, gDbPort, gDbUser, "****", gDbName) & "]", LogType.LOG_TYPE_DEBUG)
            gConn.Open()
            gConn.Close()
            CheckConnection = True
            Log("DBUtil: CheckConnection: connection ok.", LogType.LOG_TYPE_DEBUG)
        Catch ex As Exception
            Log("DBUtil: CheckConnection: " & ex.Message, LogType.LOG_TYPE_DEBUG)
        End Try
        Return CheckConnection
    End Function

    Public Function Connect() As Boolean
        Connect = False
        ' Closing first is needed before the ConnectionString is changed in CheckConnection.
        If Not gConn Is Nothing Then
            gConn.Close()
        Else
            ' Close and Dispose let go of the connection; a new one is made to reconnect.
            gConn = New MySqlConnection
        End If
        Try
            ' The root path runs when the application login fails, for example on a first run, or
            ' when gDbPass has changed, since the script's ALTER USER sets the stored password
            ' again.
            If Not CheckConnection() Then
                Try
                    gConn.ConnectionString = String.Format(gConnectionString_root, gDbHost, gDbPort, gDbRoot)
                    Log("DBUtil: opening database with ConnectionString=[" & String.Format(gConnectionString_root, gDbHost, gDbPort, "****") & "]", LogType.LOG_TYPE_DEBUG)
                    gConn.Open()
                    ' The flag is set before the schema script runs. If that script fails, the
                    ' root connection is closed here and the outer Catch clears the flag.
                    gConnected = True
                    createSchema()
                    gConn.Close()
                Catch ex As Exception
                    ' The root connection is closed before the rethrow; the outer Catch logs the
                    ' error and clears the flag, so Connect returns False rather than throwing.
                    gConn.Close()
                    Log("DBUtil: (ex2): " & ex.Message, LogType.LOG_TYPE_DEBUG)
                    Log("DBUtil: (ex2): " & "The root password is invalid.  Edit the password in the HAI configuration page.", LogType.LOG_TYPE_DEBUG)
                    Throw New Exception(ex.Message)
                End Try
            End If
            ' Reached once the test passes or the schema is built; a failure to open here also
            ' ends with gConnected False.
            gConn.ConnectionString = String.Format(gConnectionString_hai, gDbHost, gDbPort, gDbUser, gDbPass, gDbName)
            Log("DButil: connecting with " & String.Format(gConnectionString_hai, gDbHost, gDbPort, gDbUser, "****", gDbName), LogType.LOG_TYPE_DEBUG)
            gConn.Open()
            gConnected = True
        Catch ex As Exception
            Log("DBUtil: connect (ex1):" & ex.Message, LogType.LOG_TYPE_DEBUG)
            gConnected = False
        Finally
            Log("DBUtil: connection ok=" & gConnected, LogType.LOG_TYPE_DEBUG)
        End Try
        Return gConnected
    End Function

    ''' <summary>
    ''' Writes one EventLog row with the application login. msgTime comes from the column default,
    ''' and eventMsg is a VARCHAR(150) column.
    ''' </summary>
    Public Sub DBLog(ByVal eventtype As Integer, ByVal msg As String)
        ' Skips silently while disconnected, so messages logged before a successful Connect are
        ' lost.
        If Not gConnected Then Exit Sub
        Dim q As MySqlCommand
        Try
            q = New MySqlCommand
            q.CommandText = "INSERT INTO EventLog (`eventTypeId`,`eventMsg`) VALUES (@eventTypeId,@eventMsg);"
            q.Connection = gConn
            q.CommandType = CommandType.Text
            ' Parameters carry the values, so msg needs no escaping.
            q.Parameters.AddWithValue("@eventTypeId", eventtype)
            q.Parameters.AddWithValue("@eventMsg", msg)
            q.ExecuteNonQuery()
        Catch ex As Exception
            ' Errors are logged rather than thrown, so a failed insert never reaches the caller.
            Log("DBUtil: DBLog: " & ex.Message, LogType.LOG_TYPE_DEBUG)
        Finally
            If Not q Is Nothing Then
                q.Dispose()
            End If
        End Try
    End Sub

End Class
