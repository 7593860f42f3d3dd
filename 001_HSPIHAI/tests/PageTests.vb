Imports System.IO
Imports MySql.Data.MySqlClient
Imports HSPI_HAI

''' <summary>
''' Jobs 3, 4, 10 and 11: the configuration page, its post-back, the MySQL activity log and logging.
''' </summary>
Public Class PageTests

    <Fact>
    Public Sub ThePageShowsItsTabsAndARowPerZone()
        Using rig As New Rig()
            rig.StartPlugIn()
            Dim page As String = rig.HttpGet("HAI")
            For Each tab As String In {"Panels", "Configuration", "Zones", "Areas", "Codes", "Database"}
                ' Each configuration tab must appear as its own heading.
                Assert.Contains("<h3>" & tab & "</h3>", page)
            Next
            ' The zone number is zero-padded to three digits, followed by an empty cell, the
            ' status text and the zone's name.
            Assert.Contains("<td class='tablecell'>002</td><td class='tablecell'></td><td class='tablecell'>SECURE</td><td class='tablecell'>Living Room Window</td><td class='tablecell'>1</td>", page)
            ' The panel address from HAI.ini is filled into its field.
            Assert.Contains("value='127.0.0.1'", page)
        End Using
    End Sub

    <Fact>
    Public Sub EverySettingThePagePostsLandsInHaiIni()
        ' Only settings are posted here, so no panel needs to listen.
        Using rig As New Rig(withPanel:=False)
            rig.StartPlugIn()
            ' Each key is a posted field=value, and its value is the HAI.ini key with the text it
            ' must hold. Checkboxes are stored as True or False, and "/pics/hai" is stored as
            ' "pics/hai/", with the leading slash dropped and a trailing slash added.
            Dim posts As New Dictionary(Of String, String()) From {
                {"tbIpAddress=10.0.0.9", {"hai_address", "10.0.0.9"}},
                {"tbPort=4370", {"hai_port", "4370"}},
                {"tbKey1=AABB", {"hai_key1", "AABB"}},
                {"tbKey2=CCDD", {"hai_key2", "CCDD"}},
                {"tbInterface=Home", {"hai_interface", "Home"}},
                {"dlProtocol=UDP", {"hai_protocol", "UDP"}},
                {"tbcommandWait=500", {"hai_commandWait", "500"}},
                {"dlLogmode=NORMAL", {"logmode", "NORMAL"}},
                {"cbConsole=unchecked", {"consoleOutput", "False"}},
                {"cbLogToHS=checked", {"logToHomeseer", "True"}},
                {"tbImageFileLocation=/pics/hai", {"imageFileLocation", "pics/hai/"}},
                {"tbDebugFile=Logs/other.log", {"debugFile", "Logs/other.log"}},
                {"cbUseMySQL=checked", {"useMySQL", "True"}},
                {"tbmysql_dbhost=db.local", {"mysql_dbhost", "db.local"}},
                {"tbmysql_dbport=3307", {"mysql_dbport", "3307"}}}
            ' HAI.ini is read back after each single post, so each field's own write is checked.
            For Each post In posts
                rig.HttpPost("HAI", post.Key)
                Assert.Equal(post.Value(1), rig.ReadIni(post.Value(0)))
            Next

            ' The root password is stored encrypted: the stored text differs from what was posted,
            ' but Crypto.Decrypt with the same key string gives it back.
            rig.HttpPost("HAI", "tbmysql_dbroot=s3cret")
            Dim stored As String = rig.ReadIni("mysql_dbroot")
            Assert.NotEqual("s3cret", stored)
            Assert.Equal("s3cret", HSPI_HAI.Crypto.Decrypt(stored, "CHANGE_ME_HASH_KEY"))
        End Using
    End Sub

    <Fact>
    Public Sub WithMySqlOnTheActivityLogLandsInEventLog()
        Dim rootPassword As String = Environment.GetEnvironmentVariable("HAI_TEST_MYSQL_ROOT")
        ' The test fails at once, with a clear reason, when the root password is not supplied.
        Assert.False(String.IsNullOrEmpty(rootPassword), "HAI_TEST_MYSQL_ROOT must hold the root password of the MariaDB on 127.0.0.1:3306 (see README)")
        Dim root As String = "server=127.0.0.1;port=3306;uid=root;pwd=" & rootPassword & ";pooling=false"
        Using conn As New MySqlConnection(root)
            conn.Open()
            ' Dropping the account and the database first means the plug-in itself must create
            ' both.
            Call New MySqlCommand("DROP USER IF EXISTS 'hai'@'127.0.0.1'; DROP DATABASE IF EXISTS hai;", conn).ExecuteNonQuery()
        End Using

        Using rig As New Rig()
            rig.StartPlugIn()
            rig.HttpPost("HAI", "cbUseMySQL=checked")
            rig.HttpPost("HAI", "tbmysql_dbhost=127.0.0.1")
            rig.HttpPost("HAI", "tbmysql_dbroot=" & Uri.EscapeDataString(rootPassword))
            ' The settings are posted and the plug-in is then restarted, so the log database is
            ' opened at start.
            rig.StopPlugIn()
            rig.StartPlugIn()

            Using conn As New MySqlConnection(root)
                conn.Open()
                Dim count As Object = New MySqlCommand("SELECT COUNT(*) FROM hai.EventLog WHERE eventMsg = 'Synchronization complete.'", conn).ExecuteScalar()
                ' COUNT(*) comes back as a 64-bit number, and exactly one row is expected after
                ' one start.
                Assert.Equal(1L, Convert.ToInt64(count))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TheLogDatabaseOfItsNameKeepsItsRowsAndIsReachedAgain()
        Dim rootPassword As String = Environment.GetEnvironmentVariable("HAI_TEST_MYSQL_ROOT")
        Dim root As String = "server=127.0.0.1;port=3306;uid=root;pwd=" & rootPassword & ";pooling=false"
        Using conn As New MySqlConnection(root)
            conn.Open()
            Call New MySqlCommand("DROP USER IF EXISTS 'hai_log'@'127.0.0.1'; DROP DATABASE IF EXISTS hai_log;", conn).ExecuteNonQuery()
        End Using
        ' The counter opens a fresh root connection on each call and passes the message as a
        ' parameter.
        Dim count = Function(msg As String)
                        Using conn As New MySqlConnection(root)
                            conn.Open()
                            Dim q As New MySqlCommand("SELECT COUNT(*) FROM hai_log.EventLog WHERE eventMsg = @m", conn)
                            q.Parameters.AddWithValue("@m", msg)
                            Return Convert.ToInt64(q.ExecuteScalar())
                        End Using
                    End Function

        ' A database name other than hai, and an account that may only add rows.
        Dim db As New HSPI_HAI.DBUtil("hai_log", "127.0.0.1", "3306", "hai_log", "pw1", rootPassword)
        ' The constructor has already created the database and account and connected.
        Assert.True(db.gConnected)
        db.DBLog(1, "first")
        Assert.Equal(1L, count("first"))
        Using conn As New MySqlConnection(root)
            conn.Open()
            Dim grants As New List(Of String)
            Using r = New MySqlCommand("SHOW GRANTS FOR 'hai_log'@'127.0.0.1'", conn).ExecuteReader()
                While r.Read()
                    grants.Add(r.GetString(0))
                End While
            End Using
            ' The account must not have been granted ALL PRIVILEGES.
            Assert.DoesNotContain(grants, Function(g) g.Contains("ALL PRIVILEGES"))
            ' Row ids go past 65535.
            Call New MySqlCommand("ALTER TABLE hai_log.EventLog AUTO_INCREMENT = 65536", conn).ExecuteNonQuery()
        End Using

        ' Closed, it connects again when asked.
        db.Close()
        ' After Close, asking for the server version connects again and sets gConnected back to
        ' True.
        Assert.False(String.IsNullOrEmpty(db.getMySQLVersion()))
        Assert.True(db.gConnected)
        ' This row's id starts at 65536, and the insert must still succeed.
        db.DBLog(1, "past 65535")
        Assert.Equal(1L, count("past 65535"))
        db.Close()

        ' With the account's password changed in the settings, root sets it anew and the rows stay.
        db = New HSPI_HAI.DBUtil("hai_log", "127.0.0.1", "3306", "hai_log", "pw2", rootPassword)
        ' The earlier "first" row still counts 1, so connecting with the new password kept the
        ' database and its rows.
        Assert.True(db.gConnected)
        Assert.Equal(1L, count("first"))
        db.Close()
    End Sub

    <Fact>
    Public Sub InDebugModeMessagesGoToTheDebugFileAndTheConsole()
        Using rig As New Rig(withPanel:=False)
            rig.StartPlugIn()
            ' The rig writes logmode DEBUG by default: the debug file gets the message in
            ' brackets, and the console gets it after "--".
            Assert.Contains("[Checking root devices for HAI...]", File.ReadAllText(Path.Combine(rig.Folder, "Logs", "HAI.log")))
            rig.PlugIn.WaitFor("--Checking root devices for HAI...")
        End Using
    End Sub

    <Fact>
    Public Sub InNormalModeOnlyOtherThanDebugMessagesGoToHomeSeersLogAndTheConsoleAsSet()
        Using rig As New Rig(withPanel:=False, settings:=New Dictionary(Of String, String) From {{"logmode", "NORMAL"}})
            rig.StartPlugIn()
            ' In NORMAL mode the message appears once with the "  HAI  " prefix and once at the
            ' start of a line (the vbLf marks a line start in Output's joined text).
            rig.PlugIn.WaitFor("  HAI  --->Parent Device for HAI added...")
            Assert.Contains(vbLf & "--->Parent Device for HAI added...", rig.PlugIn.Output())
            Assert.DoesNotContain("Checking root devices", rig.PlugIn.Output())
            ' No debug file is created outside DEBUG mode.
            Assert.False(File.Exists(Path.Combine(rig.Folder, "Logs", "HAI.log")))

            ' Both outputs turned off: the parent device is made again, and nothing is printed of it.
            rig.StopPlugIn()
            File.Delete(Path.Combine(rig.Folder, "Data", "devices.dat"))
            ' WriteIni replaces the whole HAI.ini, so only these three keys exist at the next
            ' start.
            rig.WriteIni(New Dictionary(Of String, String) From {{"logmode", "NORMAL"}, {"logToHomeseer", "False"}, {"consoleOutput", "False"}})
            rig.StartPlugIn()
            Assert.DoesNotContain("Parent Device for HAI added", rig.PlugIn.Output())
        End Using
    End Sub

End Class
