Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.clsJQuery
Imports System.Web
Imports Scheduler.PageBuilderAndMenu

''' <summary>
''' Serves the plug-in's HAI web page: GetPagePlugin renders a six-tab page whose controls are
''' filled from settings in INIFILE, and postBackProc writes each posted control value back under
''' the same setting key. So a control's id must match between the Build…Div method that renders it
''' and the If block in postBackProc that saves it.
''' </summary>
Public Class WebPage
    Inherits clsPageBuilder
    ''' <summary>
    ''' Set from the Interface query-string value in GetPagePlugin and kept across requests, because
    ''' GetPagePlugin overwrites it only when that value is present.
    ''' </summary>
    Private selectedInterfaceKey As String
    Private deleteInterface As Boolean = False
    Private addInterface As Boolean = False
    Private editInterface As Boolean = False
    ''' <summary>
    ''' Holds a modes value. GetPagePlugin overwrites it only when the query string carries mode, so
    ''' a request without mode renders with the value left by an earlier request. The field starts
    ''' at 0, which is LIST_MODE.
    ''' </summary>
    Private mode As Integer
    Private tbSeconds As Integer = 0

    Public Const INIFILE As String = "HAI.ini"
    ''' <summary>
    ''' Read once in the constructor. A later databaseLocation saved by postBackProc changes only
    ''' the INI file, not this field, until a new instance is built.
    ''' </summary>
    Public DATABASE As String = ""


    ''' <summary>
    ''' The numeric values are what travel in the URL. BuildListInterfacesDiv appends them with
    ''' &amp; (for example "HAI?mode=" &amp; ADD_MODE gives "HAI?mode=1"), and GetPagePlugin turns
    ''' them back with CInt.
    ''' </summary>
    Private Enum modes
        LIST_MODE = 0
        ADD_MODE = 1
        DELETE_MODE = 2
        EDIT_MODE = 3
    End Enum


    Public Sub New(pagename As String)
        MyBase.New(pagename)
        ' Falls back to Data\HAI\HAI.db under the HomeSeer application path when databaseLocation
        ' is not set in the INI file.
        DATABASE = hs.GetINISetting("config", "databaseLocation", hs.GetAppPath & "\Data\HAI\HAI.db", INIFILE)
    End Sub

    ''' <summary>
    ''' handle all POST backs that were created by this plug-in
    ''' </summary>
    ''' <param name="page"></param>
    ''' <param name="data"></param>
    ''' <param name="user"></param>
    ''' <param name="userRights"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        ' Only keys present in the posted form are saved, so a post carrying one control (for
        ' example only dlLogmode after an auto post-back) leaves every other setting unchanged.
        Dim parts As Collections.Specialized.NameValueCollection
        ' The post body uses the same name=value&… encoding as a query string, so ParseQueryString
        ' splits it and decodes each value.
        parts = HttpUtility.ParseQueryString(data)
        Dim refresh As Boolean = False

        Log(data, LogType.LOG_TYPE_DEBUG)

        ' The INI keys here match the defaults read back by BuildEditInterfacesDiv (hai_protocol,
        ' hai_address, hai_port, hai_key1, hai_key2, hai_interface, hai_commandWait).
        If parts("dlProtocol") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_protocol", parts("dlProtocol"), INIFILE)
        End If

        If parts("btnTestInterface") IsNot Nothing Then

        End If

        If parts("tbDatabaseLocation") IsNot Nothing Then
            hs.SaveINISetting("config", "databaseLocation", parts("tbDatabaseLocation"), INIFILE)
        End If
        If parts("cbUseMySQL") IsNot Nothing Then
            ' The value is True only when the posted text is exactly "checked"; any other text,
            ' such as "unchecked", stores False. BuildDatabaseDiv reads it back with a
            ' case-insensitive "true" comparison.
            hs.SaveINISetting("config", "useMySQL", (parts("cbUseMySQL") = "checked"), INIFILE)
        End If
        If parts("tbmysql_dbhost") IsNot Nothing Then
            hs.SaveINISetting("config", "mysql_dbhost", parts("tbmysql_dbhost"), INIFILE)
        End If
        If parts("tbmysql_dbport") IsNot Nothing Then
            hs.SaveINISetting("config", "mysql_dbport", parts("tbmysql_dbport"), INIFILE)
        End If
        If parts("tbmysql_dbroot") IsNot Nothing Then
            ' The password is stored as the result of Crypto.Encrypt rather than as typed.
            ' BuildDatabaseDiv later puts this stored form back into the password box.
            hs.SaveINISetting("config", "mysql_dbroot", Crypto.Encrypt(parts("tbmysql_dbroot"), "CHANGE_ME_HASH_KEY"), INIFILE)
        End If

        If parts("tbcommandWait") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_commandWait", parts("tbcommandWait"), INIFILE)
        End If
        If parts("tbInterface") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_interface", parts("tbInterface"), INIFILE)
        End If

        If parts("tbIpAddress") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_address", parts("tbIpAddress"), INIFILE)
        End If
        If parts("tbPort") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_port", parts("tbPort"), INIFILE)
        End If
        If parts("tbKey1") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_key1", parts("tbKey1"), INIFILE)
        End If
        If parts("tbKey2") IsNot Nothing Then
            hs.SaveINISetting("config", "hai_key2", parts("tbKey2"), INIFILE)
        End If

        ' Queues a newpage command naming HAI on every post-back, whatever control was posted.
        pageCommands.Add("newpage", "HAI")
        ' The id value names the control that posted; btnDelDatabase and btnVacuum only queue the
        ' same newpage command again.
        If parts("id") IsNot Nothing Then

            If parts("id") = "btnDelDatabase" Then

                pageCommands.Add("newpage", "HAI")
            End If

            If parts("id") = "btnVacuum" Then

                pageCommands.Add("newpage", "HAI")
            End If

        End If

        ' dlLogmode is built with autoPostBack in BuildConfigDiv, so this branch runs as soon as
        ' the drop list changes. The stored text is DEBUG or NORMAL.
        If parts("dlLogmode") IsNot Nothing Then
            hs.SaveINISetting("config", "logmode", parts("dlLogmode"), INIFILE)
            Log("Logging set to " & parts("dlLogmode"), LogType.LOG_TYPE_DEBUG)
        End If
        ' The Test button makes objHAI run ReadConfig, picking up the settings just saved by the
        ' blocks above it in this same call.
        If parts("btTest") IsNot Nothing Then
            objHAI.ReadConfig()
        End If
        If parts("cbConsole") IsNot Nothing Then
            ' As with cbUseMySQL, only the exact text "checked" stores True. BuildConfigDiv reads
            ' consoleOutput and logToHomeseer back case-insensitively.
            hs.SaveINISetting("config", "consoleOutput", (parts("cbConsole") = "checked"), INIFILE)
        End If
        If parts("cbLogToHS") IsNot Nothing Then
            hs.SaveINISetting("config", "logToHomeseer", (parts("cbLogToHS") = "checked"), INIFILE)
        End If
        ' Normalises the image path to have no leading slash and exactly one trailing slash. For
        ' example, "/images/HAI" becomes "images/HAI/" and "images/HAI/" is kept as is.
        If parts("tbImageFileLocation") IsNot Nothing Then
            Dim imageLocation As String
            imageLocation = parts("tbImageFileLocation")
            ' Right keeps the last Length-1 characters, dropping just one leading slash. So "//x"
            ' still starts with a slash afterwards.
            If imageLocation.StartsWith("\") Or imageLocation.StartsWith("/") Then
                imageLocation = Right(imageLocation, imageLocation.Length - 1)
            End If
            ' Appends "/" only when neither separator ends the path, so a trailing "\" is left as
            ' it is rather than doubled.
            If Not imageLocation.EndsWith("/") And Not imageLocation.EndsWith("\") Then
                imageLocation = imageLocation + "/"
            End If
            hs.SaveINISetting("config", "imageFileLocation", imageLocation, INIFILE)
        End If

        If parts("tbDebugFile") IsNot Nothing Then
            hs.SaveINISetting("config", "debugFile", parts("tbDebugFile"), INIFILE)
        End If

        ' The base class handles the post-back after every INI write above, including the queued
        ' pageCommands.
        Return MyBase.postBackProc(page, data, user, userRights)


    End Function

    ''' <summary>
    ''' Rebuilds the whole page on each call. It reads the query string into fields, wraps a delete
    ''' script and six tabs in a 950px table, and returns the page from BuildPage. Any exception,
    ''' including a non-numeric mode, is logged and returned as an error string in place of the
    ''' page.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        Dim stb As New StringBuilder
        Dim html As New StringBuilder

        Try
            ' Clears the base builder's header, body and footer content before new content is
            ' added. Private fields of this class such as mode and selectedInterfaceKey are not
            ' touched by it.
            Me.reset()
            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            ' An empty query string skips parsing entirely, so mode and selectedInterfaceKey keep
            ' their previous values.
            If (queryString <> "") Then
                parts = HttpUtility.ParseQueryString(queryString)

                If parts("Interface") IsNot Nothing Then
                    Me.selectedInterfaceKey = parts("Interface")
                End If

                If parts("mode") IsNot Nothing Then
                    ' CInt throws on text such as "edit", which the outer Catch turns into the
                    ' error string. Numbers outside the modes values match no Case below, leaving
                    ' the Panels tab empty.
                    Me.mode = CInt(parts("mode"))
                End If

            End If

            ' The page header comes from HomeSeer, and the default footer is replaced later with
            ' hs.GetPageFooter.
            AddHeader(hs.GetPageHeader(pageName, "HAI", "", "", False, True))

            html.Append("<table width='950px'><tr><td align='left' valign='top'>")
            html.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            html.Append(clsPageBuilder.DivEnd)

            ' Emits a jQuery ready handler that binds a click on the element with id DeleteThis.
            ' On click it posts that element's id and DeleteThis=Submit through commonAjaxPost to
            ' the Events page, then reloads only when returnTrue is true.
            html.Append("<script>$(function() { " & vbCrLf)

            html.Append("$('#DeleteThis').click(function() {" & vbCrLf)
            html.Append("var theData='';" & vbCrLf)

            html.Append("returnTrue = false" & vbCrLf)

            ' this.id is the clicked element's id, so the post carries which element sent it.
            html.Append("theData = theData+'&id='+this.id+'&DeleteThis=Submit';" & vbCrLf)

            html.Append("commonAjaxPost(theData,'Events');" & vbCrLf)

            html.Append("if(returnTrue) {" & vbCrLf)
            html.Append("location.reload();" & vbCrLf)
            html.Append("return false;" & vbCrLf)
            html.Append("}" & vbCrLf)

            html.Append("else {" & vbCrLf)
            html.Append("return false;" & vbCrLf)
            html.Append("}" & vbCrLf)
            html.Append("});" & vbCrLf)
            html.Append("});" & vbCrLf)
            html.Append("</script>" & vbCrLf)

            Dim ajaxScript As String = ""

            ' Tabs are shown in the order they are added: Panels, Configuration, Zones, Areas,
            ' Codes, Database.
            Dim TabControl As New jqTabs("tabConfig", "HAI")
            TabControl.width = 960

            Dim html2 As New StringBuilder

            ' All four modes render the same BuildEditInterfacesDiv, which reads mode itself, so
            ' the value set here decides what that method sees.
            Select Case mode
                Case modes.LIST_MODE
                    html2.Append(BuildEditInterfacesDiv())
                ' DELETE_MODE is switched to EDIT_MODE before rendering, and the field keeps
                ' EDIT_MODE for later requests that carry no mode.
                Case modes.DELETE_MODE
                    Try
                    Catch ex As Exception

                    End Try
                    mode = modes.EDIT_MODE
                    html2.Append(BuildEditInterfacesDiv())
                Case modes.ADD_MODE
                    html2.Append(BuildEditInterfacesDiv())
                Case modes.EDIT_MODE
                    html2.Append(BuildEditInterfacesDiv())
            End Select


            Dim tab1 As New Tab
            tab1.tabTitle = "Panels"
            tab1.tabContent = html2.ToString()
            ' defaultTab is set on the tab control itself, not on tab1.
            TabControl.defaultTab = True
            TabControl.tabs.Add(tab1)

            ' html2 is reused for each tab; clearing it first stops one tab's HTML from leaking
            ' into the next.
            html2.Clear()
            html2.Append(BuildConfigDiv())
            Dim tab2 As New Tab
            tab2.tabTitle = "Configuration"
            tab2.tabContent = html2.ToString()

            TabControl.tabs.Add(tab2)

            html2.Clear()
            html2.Append(BuildZonesDiv())
            Dim tab3 As New Tab
            tab3.tabTitle = "Zones"
            tab3.tabContent = html2.ToString()
            TabControl.tabs.Add(tab3)

            html2.Clear()
            html2.Append(BuildAreasDiv())
            Dim tab4 As New Tab
            tab4.tabTitle = "Areas"
            tab4.tabContent = html2.ToString()
            TabControl.tabs.Add(tab4)

            html2.Clear()
            html2.Append(BuildCodesDiv())
            Dim tab5 As New Tab
            tab5.tabTitle = "Codes"
            tab5.tabContent = html2.ToString()
            TabControl.tabs.Add(tab5)

            html2.Clear()
            html2.Append(BuildDatabaseDiv())
            Dim tab6 As New Tab
            tab6.tabTitle = "Database"
            tab6.tabContent = html2.ToString()
            TabControl.tabs.Add(tab6)

            ' TabControl.Build turns the collected tabs into HTML inside the outer table opened at
            ' the top of the method.
            html.Append(TabControl.Build)

            html.Append("</td></tr></table>")
            ' add the body html to the page
            AddBody(html.ToString)
            AddFooter(hs.GetPageFooter(False))
            ' Stops BuildPage from adding its own footer after the HomeSeer footer added just
            ' above.
            Me.suppressDefaultFooter = True
            Return Me.BuildPage()

        Catch ex As Exception
            ' Only the exception message is logged and shown; the caller gets this text in place
            ' of the page.
            Log("GetPagePlugin: " & ex.Message, LogType.LOG_TYPE_ERROR)
            Return "error creating the webpage.  " & ex.Message
        End Try


    End Function



    ''' <summary>
    ''' Renders a version row, a cbSendLogs slider, a tbDebugFile text box and a btnSendLogs button.
    ''' tbDebugFile shares its id with the Configuration tab's box, so postBackProc saves either one
    ''' to the same debugFile setting.
    ''' </summary>
    Function BuildBetaDiv() As String
        Dim stb As New StringBuilder()
        stb.Append(clsPageBuilder.DivStart("divBeta", ""))
        stb.Append("<table width='950px'><tr><td valign='top' align='left' width='70%'>")
        stb.Append("<table width='100%'>")

        stb.Append("<tr>")
        stb.Append("<td class='tablecell' align='left' width='30%'>Version</td>")
        ' The version shown is that of the running assembly, in Major.Minor.Build.Revision form.
        stb.Append("<td class='tablecell' align='left'>" & "v" + Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & "</td>")
        stb.Append("</tr>")

        'send logs to support
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Send logs to support?</td>")
        stb.Append("<td class='tablecell' align='left'>")

        ' The slider always starts unchecked here, since no INI setting is read for it.
        Dim button9 As New clsJQuery.jqCheckBox("cbSendLogs", "", "HAI", True, False)
        button9.checked = False
        button9.sliderStyle = True
        button9.toolTip = "Use this to send debug logs to support."
        stb.Append(button9.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'debug logging filename
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Debug Log File</td>")
        stb.Append("<td class='tablecell' align='left'>")

        ' Defaults to Logs/HAI.log when debugFile is not yet set in the INI file.
        Dim tb As New clsJQuery.jqTextBox("tbDebugFile", "text", hs.GetINISetting("config", "debugFile", "Logs/HAI.log", INIFILE), Me.PageName, 50, False)
        tb.promptText = "Debug Filename"
        tb.toolTip = "This is the file to send to support."
        tb.name = "tbDebugFile"
        tb.enabled = True
        stb.Append(tb.Build)

        stb.Append("</td>")
        stb.Append("</tr>")

        'send logs
        Dim button10 As New clsJQuery.jqButton("btnSendLogs", "Email Logs to Support", "HAI", True)
        stb.Append(button10.Build)

        stb.Append("</td>")
        stb.Append("</tr>")
        stb.Append("</table>")

        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")

        stb.Append("<br>This screen is used to send debug log files to support.")
        stb.Append("<br><br>You must enable the Send Logs checkbox before sending.")

        stb.Append("</td></tr></table>")
        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function


    ''' <summary>
    ''' Writes one table row per entry in colZones, plus a full-width row holding the zone's
    ''' ToString output, so each zone takes two rows. The nine header cells match the nine data
    ''' cells and the colspan of 9.
    ''' </summary>
    Function BuildZonesDiv() As String
        Dim stb As New System.Text.StringBuilder

        ' start by creating a container div
        stb.Append(clsPageBuilder.DivStart("divZones", ""))

        stb.Append("<table width='100%'>")
        stb.Append("<tr class='tableheader'><td>#</td><td>Annotation</td><td>Status</td><td>Name</td><td>Area</td><td>Loop</td><td>Zone Type</td><td>isSecurity?</td><td>isArming?</td></tr>")
        ' Iterates by index from 0 to Count-1, so an empty colZones produces only the header and
        ' the closing blank row.
        For zoneIndex As Integer = 0 To colZones.Count - 1
            stb.Append("<tr>")
            Dim z As Classes.Zone = colZones.GetByIndex(zoneIndex)
            ' D3 pads the id to three digits, for example 7 becomes "007" and 123 stays "123".
            stb.Append("<td class='tablecell'>" & z.zoneId.ToString("D3") & "</td>")
            stb.Append("<td class='tablecell'>" & z.annotation & "</td>")
            stb.Append("<td class='tablecell'>" & z.statusText & "</td>")
            ' Looks up the HomeSeer device linked to the zone; when none is found only the zone
            ' name is shown.
            Dim dv As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(z.hsDeviceRef)
            If dv IsNot Nothing Then
                ' When the HomeSeer device has been renamed, both names are shown, the zone name
                ' first and the device name below it after a <br>.
                If dv.Name(hs) <> z.name Then
                    stb.Append("<td class='tablecell'>" & z.name & "<br>" & dv.Name(hs) & "</td>")
                Else
                    stb.Append("<td class='tablecell'>" & z.name & "</td>")
                End If
            Else
                stb.Append("<td class='tablecell'>" & z.name & "</td>")
            End If

            stb.Append("<td class='tablecell'>" & z.area & "</td>")
            stb.Append("<td class='tablecell'>" & z.analogLoop & "</td>")

            stb.Append("<td class='tablecell'>" & z.zoneTypeText & "</td>")
            ' Concatenating a Boolean writes "True" or "False". True values are coloured green, by
            ' a style attribute here and by a font tag in the isArming column.
            If z.isSecurityZone = False Then
                stb.Append("<td class='tablecell'>" & z.isSecurityZone & "</td>")
            Else
                stb.Append("<td class='tablecell' style='color: green;'>" & z.isSecurityZone & "</td>")
            End If

            If z.isArmingZone = False Then
                stb.Append("<td class='tablecell'>" & z.isArmingZone & "</td>")
            Else
                stb.Append("<td class='tablecell'><font color='green'>" & z.isArmingZone & "</td>")
            End If

            stb.Append("</tr>")
            ' Adds a full-width row with the zone's ToString output under each zone's data row.
            stb.Append("<tr><td colspan='9'>" & z.ToString & "</td></tr>")
        Next
        ' A blank full-width row closes the list even when there are no zones.
        stb.Append("<tr><td class='tablecell' colspan='9'>&nbsp;</td></tr>")

        stb.Append("</table>")
        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Renders the Areas tab as a header row (# and Name) with no data rows, next to an empty side
    ''' column.
    ''' </summary>
    Function BuildAreasDiv() As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("divArea", ""))
        stb.Append("<table width='950px'><tr><td valign='top' align='left' width='70%'>")
        stb.Append("<table width='100%'>")
        stb.Append("<tr class='tableheader'><td>#</td><td>Name</td></tr>")
        stb.Append("</table>")
        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")
        stb.Append("<br>")
        stb.Append("<br>")
        stb.Append("</td></tr></table>")

        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Renders the Codes tab as a five-column header row with no data rows, next to an empty side
    ''' column.
    ''' </summary>
    Function BuildCodesDiv() As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("divCode", ""))
        stb.Append("<table width='950px'><tr><td valign='top' align='left' width='70%'>")
        stb.Append("<table width='100%'>")
        stb.Append("<tr class='tableheader'><td>#</td><td>Name</td><td>Description</td><td>code</td><td>authority</td></tr>")
        stb.Append("</table>")
        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")
        stb.Append("<br>")
        stb.Append("<br>")
        stb.Append("</td></tr></table>")

        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the Configuration tab. Each control is seeded from its INI setting and posts back
    ''' under the id that postBackProc saves (dlLogmode, cbConsole, cbLogToHS, tbDebugFile,
    ''' tbImageFileLocation, btTest). A side column carries the help text.
    ''' </summary>
    Function BuildConfigDiv() As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("divConfig", ""))

        stb.Append("<table width='950px'><tr><td valign='top' align='left' width='70%'>")
        stb.Append("<table width='100%'>")

        stb.Append("<tr>")
        stb.Append("<td class='tablecell' align='left' width='30%'>Version</td>")
        stb.Append("<td class='tablecell' align='left'>" & "v" + Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & "</td>")
        stb.Append("</tr>")

        'debug logging
        Dim logMode As String = hs.GetINISetting("config", "logmode", "NORMAL", INIFILE)
        ' logMode defaults to NORMAL. A stored value other than DEBUG or NORMAL leaves neither
        ' item marked selected.
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Logging</td>")
        stb.Append("<td class='tablecell' align='left'>")

        Dim logModeList As New clsJQuery.jqDropList("dlLogmode", Me.PageName, False)
        logModeList.AddItem("DEBUG", "DEBUG", (logMode = "DEBUG"))
        logModeList.AddItem("NORMAL", "NORMAL", (logMode = "NORMAL"))
        logModeList.toolTip = "Leave set to NORMAL unless you need to capture DEBUG logs."
        ' autoPostBack sends dlLogmode to postBackProc as soon as the selection changes, without a
        ' separate save.
        logModeList.autoPostBack = True
        stb.Append(logModeList.Build())

        stb.Append("</td>")
        stb.Append("</tr>")

        'console output
        Dim consoleSetting As String = hs.GetINISetting("config", "consoleOutput", "True", INIFILE)
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Console Output?</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim button6 As New clsJQuery.jqCheckBox("cbConsole", "", "HAI", True, False)


        ' consoleOutput defaults to "True". Because the comparison lowercases first, "True" and
        ' "true" both check the slider; anything else unchecks it.
        If consoleSetting.ToLower = "true" Then
            button6.checked = True
        Else
            button6.checked = False
        End If

        button6.sliderStyle = True
        button6.toolTip = "Use this if you want activity logged to the plugin's console."
        stb.Append(button6.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'homeseer log output
        Dim cbLogToHS As String = hs.GetINISetting("config", "logToHomeseer", "True", INIFILE)
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Log to Homeseer?</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim button7 As New clsJQuery.jqCheckBox("cbLogToHS", "", "HAI", True, False)

        ' logToHomeseer also defaults to "True", so logging to HomeSeer is on until it is switched
        ' off.
        If cbLogToHS.ToLower = "true" Then
            button7.checked = True
        Else
            button7.checked = False
        End If

        button7.sliderStyle = True
        button7.toolTip = "Use this if you want output to show in HS Log (recommended)."
        stb.Append(button7.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'debug logging filename
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Debug Log File</td>")
        stb.Append("<td class='tablecell' align='left'>")

        Dim tb As New clsJQuery.jqTextBox("tbDebugFile", "text", hs.GetINISetting("config", "debugFile", "Logs/HAI.log", INIFILE), Me.PageName, 50, False)
        tb.promptText = "Debug Filename"
        tb.toolTip = "Enter a folder and filename for the debug logs (relative to HS root folder)."
        tb.name = "tbDebugFile"
        tb.enabled = True
        stb.Append(tb.Build)

        stb.Append("</td>")
        stb.Append("</tr>")

        'image file location output
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Image File Location</td>")
        stb.Append("<td class='tablecell' align='left'>")

        ' The default "images/HAI/" is already in the form postBackProc produces: no leading slash
        ' and one trailing slash.
        tb = New clsJQuery.jqTextBox("tbImageFileLocation", "text", hs.GetINISetting("config", "imageFileLocation", "images/HAI/", INIFILE), Me.PageName, 50, False)
        tb.promptText = "Image files"
        tb.toolTip = "Enter location of device images files (relative to the html folder)."
        tb.name = "tbImageFileLocation"
        tb.enabled = True
        stb.Append(tb.Build)

        stb.Append("</td>")
        stb.Append("</tr>")

        'test button
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Test button</td>")
        stb.Append("<td class='tablecell' align='left'>")

        ' Posting btTest makes postBackProc call objHAI.ReadConfig.
        Dim button1 As New clsJQuery.jqButton("btTest", "Test", "HAI", False)
        button1.toolTip = "Button for testing purposes only..."
        button1.enabled = True
        stb.Append(button1.Build)

        stb.Append("</td>")
        stb.Append("</tr>")

        stb.Append("</td>")
        stb.Append("</tr>")
        stb.Append("</table>")

        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")
        stb.Append("<br>Use this screen to set basic configuration options of the plug-in.")
        stb.Append("<br>Do not leave the plug-in running in DEBUG mode indefinitely.")

        stb.Append("<br><br>Helpful Links:  ")

        stb.Append("</td></tr></table>")
        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the Database tab with the MySQL switch, host, port and root-password fields. The ids
    ''' match the keys postBackProc saves, and a side column explains why root access is asked for.
    ''' </summary>
    Function BuildDatabaseDiv() As String

        Dim stb As New StringBuilder
        Dim s As String
        stb.Append(clsPageBuilder.DivStart("divDatabase", ""))
        stb.Append("<table width='950px'><tr><td valign='top' align='left' width='70%'>")
        stb.Append("<table width='100%'>")
        'MySQL Enable
        stb.Append("<tr><td class='tablecell' align='left' width='30%'>Use MySQL Logging?</td>")
        stb.Append("<td class='tablecell' align='left'>")
        ' useMySQL defaults to "False", so the switch starts off until "checked" has been posted
        ' once.
        Dim setting2 As String = hs.GetINISetting("config", "useMySQL", "False", INIFILE)
        Dim button9 As New clsJQuery.jqCheckBox("cbUseMySQL", "", "HAI", True, False)

        If setting2.ToLower = "true" Then
            button9.checked = True
        Else
            button9.checked = False
        End If

        button9.sliderStyle = True
        button9.toolTip = "Use this if you want to log all activity to a MySQL Database."
        stb.Append(button9.Build)
        stb.Append("</td>")
        stb.Append("</tr>")
        'database host
        stb.Append("<tr>")
        stb.Append("<td class='tablecell' width='30%'>MySQL Database IP")
        stb.Append("</td>")

        stb.Append("<td class='tablecell' align='left'>")
        Dim tb2 As New clsJQuery.jqTextBox("tbmysql_dbhost", "text", hs.GetINISetting("config", "mysql_dbhost", "localhost", INIFILE), "HAI", 20, False)
        tb2.toolTip = "Enter the IP address of the MySQL database."
        tb2.name = "tbmysql_dbhost"
        tb2.enabled = True
        stb.Append(tb2.Build)
        stb.Append("</td>")

        stb.Append("</tr>")

        'database port
        stb.Append("<tr>")
        stb.Append("<td class='tablecell' width='30%'>MySQL Database Port")
        stb.Append("</td>")

        stb.Append("<td class='tablecell' align='left'>")
        ' The port defaults to 3306; the box is sized for 4 characters.
        tb2 = New clsJQuery.jqTextBox("tbmysql_dbport", "text", hs.GetINISetting("config", "mysql_dbport", "3306", INIFILE), "HAI", 4, False)
        tb2.toolTip = "Enter the port for the MySQL database."
        tb2.name = "tbmysql_dbport"
        tb2.enabled = True
        stb.Append(tb2.Build)
        stb.Append("</td>")

        stb.Append("</tr>")

        stb.Append("<tr><td class='tablecell' align='left' style='width:30%'>MySQL Root Password</td>")
        stb.Append("<td class='tablecell' align='left'>")
        ' When no password has been stored the box starts blank. Otherwise it shows the stored INI
        ' text, which postBackProc wrote through Crypto.Encrypt.
        If hs.GetINISetting("config", "mysql_dbroot", "", INIFILE) <> "" Then
            s = hs.GetINISetting("config", "mysql_dbroot", "root", INIFILE)
        Else
            s = ""
        End If
        ' The "password" type makes the browser mask the pre-filled text.
        tb2 = New clsJQuery.jqTextBox("tbmysql_dbroot", "password", s, "HAI", 25, False)
        tb2.promptText = "MySQL Root Password"
        tb2.toolTip = "Enter the MySQL root password."
        tb2.name = "tbmysql_dbroot"
        stb.Append(tb2.Build)
        stb.Append("&nbsp;&nbsp;&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>")


        stb.Append("</table>")
        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")
        stb.Append("The HAI Plugin can log all activity to a MySQL Database.")
        stb.Append("<br><br>The plugin needs root access to your MySQL database to create a schema for the HAI plugin.  Once the schema is created, the HAI plugin uses its own login/password for MySQL access.")

        stb.Append("</td></tr></table>")
        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Renders a fixed one-row table. Apart from the cbActive slider, every cell holds placeholder
    ''' text, and no client data or INI setting is read.
    ''' </summary>
    Function BuildClientAlertsDiv() As String
        Dim stb As New StringBuilder
        stb.Append(clsPageBuilder.DivStart("divClientAlerts", ""))
        stb.Append("<table width='950px'>")
        stb.Append("<tr><td align='left'>")
        stb.Append("   <table width='100%'><tr><td>")
        stb.Append("   <tr class='tableheader'><td align='left'>Client Name</td>")
        stb.Append("       <td align='left'>Trigger on Connect?</td>")
        stb.Append("       <td align='left'>Trigger on Disconnect?</td>")
        stb.Append("       <td align='left'>Active?</td>")
        stb.Append("       <td align='left'>&nbsp;</td>")
        stb.Append("   </tr>")
        stb.Append("   <tr>")
        stb.Append("       <td class='tablecell' align='left'>Dropdown for Client List</td>")
        stb.Append("       <td class='tablecell' align='left'>checkbox</td>")
        stb.Append("       <td class='tablecell' align='left'>checkbox</td>")
        stb.Append("       <td class='tablecell' align='left'>")
        ' The slider is always rendered checked, whatever was chosen before.
        Dim clientEnable As New clsJQuery.jqCheckBox("cbActive", "", "HAI", True, True)
        clientEnable.sliderStyle = True
        clientEnable.checked = True
        clientEnable.toolTip = "Use this to enable or disable the trigger."
        stb.Append(clientEnable.Build)

        stb.Append("       </td>")

        stb.Append("       <td class='tablecell' align='left'>delete</td>")
        stb.Append("   </tr>")
        stb.Append("</table>")
        stb.Append("   <td class='tablecell' align='left'>")
        stb.Append("   <p>Use this screen to define up to 10 clients that can trigger HS Events.")
        stb.Append("   <p>For example, you can create HS Events when certain clients connect/disconnect on your network.")
        stb.Append("   <p>If your client is not listed, connect it to your network, go to Utilities and Refresh your data.")
        stb.Append("   </td>")
        stb.Append("   </tr>")

        stb.Append("</table>")

        stb.Append(clsPageBuilder.DivEnd)
        Return stb.ToString
    End Function


    ''' <summary>
    ''' Renders the panel connection form from the hai_* INI settings. Each control id (tbInterface,
    ''' tbIpAddress, tbPort, tbKey1, tbKey2, dlProtocol, tbcommandWait) is a key that postBackProc
    ''' saves back, so renaming one here needs the matching change there.
    ''' </summary>
    Function BuildEditInterfacesDiv() As String
        Dim stb As New StringBuilder

        Dim interfaceName As String = ""
        Dim ipAddress As String = ""

        If mode = modes.EDIT_MODE Then

        End If

        stb.Append("<table width='950px'>")
        stb.Append("<tr><td align='left' width='70%'>")

        stb.Append("   <table width='100%'><tr><td>")

        'panel name

        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Panel Name</td>")
        stb.Append("<td class='tablecell' align='left'>")
        ' Empty defaults mean a first visit shows blank boxes with their prompt text.
        Dim textbox2 As New clsJQuery.jqTextBox("tbInterface", "text", hs.GetINISetting("config", "hai_interface", "", INIFILE), PageName, 25, False)
        textbox2.promptText = "Panel Name"
        textbox2.toolTip = "Enter a friendly name for this Panel."
        textbox2.name = "tbInterface"
        stb.Append(textbox2.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'ipaddress
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >IP Address</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim textbox3 As New clsJQuery.jqTextBox("tbIpAddress", "text", hs.GetINISetting("config", "hai_address", "", INIFILE), PageName, 25, False)
        textbox3.promptText = "IP Address"
        textbox3.toolTip = "Enter the IP address of the Interface."
        textbox3.name = "tbIpAddress"
        stb.Append(textbox3.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'port
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Port</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim textbox4 As New clsJQuery.jqTextBox("tbPort", "text", hs.GetINISetting("config", "hai_port", "", INIFILE), PageName, 6, False)
        textbox4.promptText = "Port"
        textbox4.toolTip = "Enter the port of the Interface."
        textbox4.name = "tbPort"
        stb.Append(textbox4.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'key1
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Key 1</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim key1 As New clsJQuery.jqTextBox("tbKey1", "text", hs.GetINISetting("config", "hai_key1", "", INIFILE), PageName, 25, False)
        key1.promptText = "Key 1"
        key1.toolTip = "Enter key 1."
        key1.name = "tbKey1"
        stb.Append(key1.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'key2
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Key 2</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim key2 As New clsJQuery.jqTextBox("tbKey2", "text", hs.GetINISetting("config", "hai_key2", "", INIFILE), PageName, 25, False)
        key2.promptText = "Key 2"
        key2.toolTip = "Enter key 2."
        key2.name = "tbKey2"
        stb.Append(key2.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'protocol
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Protocol</td>")
        stb.Append("<td class='tablecell' align='left'>")
        Dim dlProtocol As New clsJQuery.jqDropList("dlProtocol", Me.PageName, False)
        Dim selectedProtocol As String = hs.GetINISetting("config", "hai_protocol", "", INIFILE)
        ' "Please Select" carries an empty value and is the selected item while hai_protocol is
        ' unset. A stored value other than TCP or UDP leaves no item selected.
        dlProtocol.AddItem("Please Select", "", selectedProtocol = "")
        dlProtocol.AddItem("TCP", "TCP", selectedProtocol = "TCP")
        dlProtocol.AddItem("UDP", "UDP", selectedProtocol = "UDP")
        dlProtocol.toolTip = "Select protocol TCP or UDP."
        dlProtocol.name = "dlProtocol"
        stb.Append(dlProtocol.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        'command time
        stb.Append("<tr><td class='tablecell' align='left' style='width:30%' >Command Wait (in ms)</td>")
        stb.Append("<td class='tablecell' align='left'>")
        ' The command wait defaults to 3000 ms when hai_commandWait is unset.
        Dim tcw As New clsJQuery.jqTextBox("tbcommandWait", "text", hs.GetINISetting("config", "hai_commandWait", "3000", INIFILE), PageName, 6, False)
        tcw.promptText = "Enter the amount of time to wait (in ms) between HAI panel commands."
        tcw.toolTip = "Enter the amount of time to wait (in ms) between HAI panel commands."
        tcw.name = "tbcommandWait"
        stb.Append(tcw.Build)
        stb.Append("</td>")
        stb.Append("</tr>")

        stb.Append("</td></tr>")
        stb.Append("</td></tr>")
        stb.Append("</table>")
        stb.Append("   <td class='tablecell' align='left' valign='top'>")
        stb.Append("   <p>Use this screen to tell the plugin about your HAI panel.")
        stb.Append("   </td>")
        stb.Append("   </tr>")

        stb.Append("</table>")

        Return stb.ToString
    End Function


    ''' <summary>
    ''' Parameters are untyped, so dl is late-bound and only needs an AddItem method. Each item is
    ''' marked selected when ctz equals its value, for example ctz "-5.0" selects the Eastern entry,
    ''' and an empty ctz selects "Please Select".
    ''' </summary>
    Private Sub loadTimeZones(ByRef dl, ByVal ctz)
        dl.AddItem("Please Select", "", ctz = "")
        dl.AddItem("(GMT -10:00) Hawaii", "-10.0", ctz = "-10.0")
        dl.AddItem("(GMT -9:00)  Alaska", "-9.0", ctz = "-9.0")
        dl.AddItem("(GMT -8:00)  Pacific Time  (US & Canada)", "-8.0", ctz = "-8.0")
        dl.AddItem("(GMT -7:00)  Mountain Time (US & Canada)", "-7.0", ctz = "-7.0")
        dl.AddItem("(GMT -6:00)  Central Time  (US & Canada)", "-6.0", ctz = "-6.0")
        dl.AddItem("(GMT -5:00)  Eastern Time  (US & Canada)", "-5.0", ctz = "-5.0")
        dl.AddItem("(GMT -4:00)  Atlantic Time (Canada)", "-4.0", ctz = "-4.0")
    End Sub


    ''' <summary>
    ''' Renders an add button and a table row of delete and edit links. Each link carries the mode
    ''' number, and delete and edit also carry an Interface id, both of which GetPagePlugin reads
    ''' from the query string.
    ''' </summary>
    Public Function BuildListInterfacesDiv() As String
        Dim stb As New System.Text.StringBuilder("")
        stb.Append(clsPageBuilder.DivStart("divInterfaces", ""))
        stb.Append("<table width='950px'>")
        stb.Append("<tr><td valign='top' align='left' width='70%'>")
        stb.Append("       <table width='100%'>")

        stb.Append("       <tr><td colspan='3'>")
        Dim button6 As New clsJQuery.jqButton("btnAddInterface", "", "HAI", False)
        button6.imagePathNormal = "/images/HomeSeer/ui/Expand.png"
        button6.toolTip = "Add new Interface."
        ' Points the add button at mode 1 (ADD_MODE), which GetPagePlugin renders through
        ' BuildEditInterfacesDiv.
        button6.url = "HAI?mode=" & modes.ADD_MODE
        stb.Append(button6.Build)
        stb.Append("&nbsp;&nbsp;Add a new Interface</td></tr>")


        stb.Append("<tr class='tableheader'><td align='left'>&nbsp;</td><td align='left'>Interface</td><td align='left'>IP Address</td></tr>")
        Dim trClass As String = "tablerowodd"
        Dim row As DataRow
        Dim rowIndex As Integer
        stb.Append("<tr class='" & trClass & "'>")
        'delete interface
        stb.Append("<td>")
        ' rowIndex is appended to the button id to give each row's button its own id.
        Dim button4 As New clsJQuery.jqButton("btnDeleteInterfacer" & rowIndex, "Delete", "HAI", True)
        button4.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
        button4.toolTip = "Delete this Interface."
        ' Sends both the interface id and mode 2 (DELETE_MODE); GetPagePlugin stores the id in
        ' selectedInterfaceKey and switches the mode to EDIT_MODE.
        button4.url = "HAI?Interface=" & row("id") & "&mode=" & modes.DELETE_MODE
        stb.Append(button4.Build)
        stb.Append("&nbsp;")

        'edit interface
        Dim button5 As New clsJQuery.jqButton("btnEditInterface" & rowIndex, "Edit", "HAI", False)
        button5.imagePathNormal = "/images/HomeSeer/ui/Edit.png"
        button5.toolTip = "Edit this Interface."
        button5.url = "HAI?Interface=" & row("id") & "&mode=" & modes.EDIT_MODE
        stb.Append(button5.Build)
        stb.Append("&nbsp;")

        stb.Append("</td>")

        ' The interface name links to the same edit URL as the edit button.
        stb.Append("<td><a href='HAI?Interface=" & row("id") & "&mode=" & modes.EDIT_MODE & "'>" & row("Interface") & "</a></td>")
        stb.Append("<td>" & row("ipaddress") & "</td>")

        stb.Append("</tr>")

        stb.Append("</table>")

        stb.Append("</td>")
        stb.Append("<td class='tablecell' align='left' valign='top'>")
        stb.Append("   </td>")

        stb.Append("   </tr>")

        stb.Append("</table>")
        stb.Append(clsPageBuilder.DivEnd)

        ' Each button reference is set to Nothing once its HTML has been appended to stb.
        If Not button6 Is Nothing Then
            button6 = Nothing
        End If
        If Not button5 Is Nothing Then
            button5 = Nothing
        End If
        If Not button4 Is Nothing Then
            button4 = Nothing
        End If

        Return stb.ToString
    End Function


    ''' <summary>
    ''' Parses a d.hh:mm:ss string and returns the hours part. For example, "1.02:30:45" splits on
    ''' "." to give days 1, then on ":" to give "1.02", "30", "45"; "1.02" split on "." gives hours
    ''' 2. A string without a day part, such as "02:30:45", fails in CInt and is reported as an
    ''' invalid updateFrequency.
    ''' </summary>
    Function getUpdateFrequencyHours(ByVal s As String) As Integer
        Dim fields() As String
        Dim fields2() As String

        Dim days As Integer
        Dim hours As Integer
        Dim minutes As Integer
        Dim seconds As Integer

        Try
            ' The first "." split must start with a number; CInt throws otherwise and the Catch
            ' below replaces the error.
            fields = s.Split(".")
            days = CInt(fields(0))
            fields2 = s.Split(":")
            ' Splitting the text before the first ":" on "." separates the day count from the
            ' hours, so fields(1) is the hours.
            fields = Split(fields2(0), ".")
            hours = CInt(fields(1))
            minutes = CInt(fields2(1))
            seconds = CInt(fields2(2))
        Catch ex As Exception
            ' Every parse failure, whether a bad number or a missing part, surfaces as this one
            ' message and the original exception is not kept.
            Throw New Exception("invalid updateFrequency in config file.")
        End Try

        Return hours

    End Function

    ''' <summary>
    ''' Uses the same parse as getUpdateFrequencyHours but returns the minutes. For example,
    ''' "1.02:30:45" gives 30, and the same malformed input raises the same invalid updateFrequency
    ''' exception.
    ''' </summary>
    Function getUpdateFrequencyMinutes(ByVal s As String) As Integer
        Dim fields() As String
        Dim fields2() As String
        Dim days As Integer
        Dim hours As Integer
        Dim minutes As Integer
        Dim seconds As Integer

        Try
            fields = s.Split(".")
            days = CInt(fields(0))
            fields2 = s.Split(":")
            fields = Split(fields2(0), ".")
            hours = CInt(fields(1))
            minutes = CInt(fields2(1))
            seconds = CInt(fields2(2))
        Catch ex As Exception
            Throw New Exception("invalid updateFrequency in config file.")
        End Try

        Return minutes

    End Function

    ''' <summary>
    ''' Uses the same parse as getUpdateFrequencyHours but returns the seconds. For example,
    ''' "1.02:30:45" gives 45; a string with fewer than three ":" parts fails on fields2(2) and is
    ''' reported as invalid.
    ''' </summary>
    Function getUpdateFrequencySeconds(ByVal s As String) As Integer
        Dim fields() As String
        Dim fields2() As String
        Dim days As Integer
        Dim hours As Integer
        Dim minutes As Integer
        Dim seconds As Integer

        Try
            fields = s.Split(".")
            days = CInt(fields(0))
            fields2 = s.Split(":")
            fields = Split(fields2(0), ".")
            hours = CInt(fields(1))
            minutes = CInt(fields2(1))
            seconds = CInt(fields2(2))
        Catch ex As Exception
            Throw New Exception("invalid updateFrequency in config file.")
        End Try

        Return seconds

    End Function


End Class
