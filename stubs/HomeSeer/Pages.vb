' Stand-in for HomeSeer HS3's web page helpers (namespaces Scheduler.clsJQuery and
' Scheduler.PageBuilderAndMenu of HomeSeerAPI.dll): the controls and the page builder the HAI plug-in's
' files use. Build gives plain HTML (<select>, <input>, <button>) whose name and id are the control's
' name, with no scripts: a control's value posts as name=value.
Imports System.Collections.Specialized
Imports System.Text
Imports System.Web

Namespace Scheduler

    Friend Module Html
        ''' <summary>Text made safe for an attribute in single quotes or for element content.</summary>
        Friend Function Enc(text As String) As String
            Return HttpUtility.HtmlEncode(If(text, "")).Replace("'", "&#39;")
        End Function

        ''' <summary>" name='value'", or "" when value is empty.</summary>
        Friend Function Attr(name As String, value As String) As String
            If String.IsNullOrEmpty(value) Then Return ""
            Return " " & name & "='" & Enc(value) & "'"
        End Function
    End Module

End Namespace

Namespace Scheduler.clsJQuery

    ''' <summary>A drop-down list: &lt;select name id&gt; with an &lt;option&gt; per item.</summary>
    Public Class jqDropList
        Public name As String
        Public toolTip As String = ""
        Public autoPostBack As Boolean
        Private ReadOnly pageName As String
        Private ReadOnly items As New List(Of Tuple(Of String, String, Boolean))

        Public Sub New(name As String, pageName As String, autoPostBack As Boolean)
            Me.name = name
            Me.pageName = pageName
            Me.autoPostBack = autoPostBack
        End Sub

        Public Sub AddItem(text As String, value As String, selected As Boolean)
            items.Add(Tuple.Create(text, value, selected))
        End Sub

        Public Function Build() As String
            Dim sb As New StringBuilder
            sb.Append("<select" & Attr("name", name) & Attr("id", name) & Attr("title", toolTip) & ">")
            For Each item In items
                sb.Append("<option value='" & Enc(item.Item2) & "'" & If(item.Item3, " selected", "") & ">" & Enc(item.Item1) & "</option>")
            Next
            sb.Append("</select>")
            Return sb.ToString
        End Function
    End Class

    ''' <summary>A check box that posts name=checked when checked.</summary>
    Public Class jqCheckBox
        Public checked As Boolean
        Public sliderStyle As Boolean
        Public toolTip As String = ""
        Private ReadOnly name As String
        Private ReadOnly label As String
        Private ReadOnly pageName As String
        Private ReadOnly autoPostBack As Boolean
        Private ReadOnly submitForm As Boolean

        Public Sub New(name As String, label As String, pageName As String, autoPostBack As Boolean, submitForm As Boolean)
            Me.name = name
            Me.label = label
            Me.pageName = pageName
            Me.autoPostBack = autoPostBack
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As String = "<input type='checkbox'" & Attr("name", name) & Attr("id", name) & " value='checked'" &
                If(checked, " checked", "") & Attr("title", toolTip) & ">"
            If Not String.IsNullOrEmpty(label) Then s &= "<label for='" & Enc(name) & "'>" & Enc(label) & "</label>"
            Return s
        End Function
    End Class

    ''' <summary>A text box: &lt;input type=(text|password|…) name id value size&gt;.</summary>
    Public Class jqTextBox
        Public name As String
        Public promptText As String = ""
        Public toolTip As String = ""
        Public enabled As Boolean = True
        Private ReadOnly type As String
        Private ReadOnly defaultText As String
        Private ReadOnly pageName As String
        Private ReadOnly size As Integer
        Private ReadOnly submitOnEnter As Boolean

        Public Sub New(name As String, type As String, defaultText As String, pageName As String, size As Integer, submitOnEnter As Boolean)
            Me.name = name
            Me.type = type
            Me.defaultText = defaultText
            Me.pageName = pageName
            Me.size = size
            Me.submitOnEnter = submitOnEnter
        End Sub

        Public Function Build() As String
            Return "<input" & Attr("type", If(String.IsNullOrEmpty(type), "text", type)) & Attr("name", name) & Attr("id", name) &
                " value='" & Enc(defaultText) & "'" & If(size > 0, " size='" & size & "'", "") &
                Attr("placeholder", promptText) & Attr("title", toolTip) & If(enabled, "", " disabled") & ">"
        End Function
    End Class

    ''' <summary>A button that posts name=label; with a url, a link around it leads there.</summary>
    Public Class jqButton
        Public toolTip As String = ""
        Public enabled As Boolean = True
        Public imagePathNormal As String = ""
        Public url As String = ""
        Private ReadOnly name As String
        Private ReadOnly label As String
        Private ReadOnly pageName As String
        Private ReadOnly submitForm As Boolean

        Public Sub New(name As String, label As String, pageName As String, submitForm As Boolean)
            Me.name = name
            Me.label = label
            Me.pageName = pageName
            Me.submitForm = submitForm
        End Sub

        Public Function Build() As String
            Dim s As String = "<button type='submit'" & Attr("name", name) & Attr("id", name) & " value='" & Enc(label) & "'" &
                Attr("title", toolTip) & If(enabled, "", " disabled") & ">"
            If Not String.IsNullOrEmpty(imagePathNormal) Then s &= "<img src='" & Enc(imagePathNormal) & "' alt='" & Enc(label) & "'>"
            s &= Enc(label) & "</button>"
            If Not String.IsNullOrEmpty(url) Then s = "<a href='" & Enc(url) & "'>" & s & "</a>"
            Return s
        End Function
    End Class

    ''' <summary>A hint shown when the pointer rests on it.</summary>
    Public Class jqToolTip
        Private ReadOnly text As String

        Public Sub New(text As String)
            Me.text = text
        End Sub

        Public Function Build() As String
            Return "<span title='" & Enc(text) & "'>(?)</span>"
        End Function
    End Class

    ''' <summary>A time span picker (the plug-in only makes one).</summary>
    Public Class jqTimeSpanPicker
        Private ReadOnly name As String
        Private ReadOnly label As String
        Private ReadOnly pageName As String
        Private ReadOnly autoPostBack As Boolean

        Public Sub New(name As String, label As String, pageName As String, autoPostBack As Boolean)
            Me.name = name
            Me.label = label
            Me.pageName = pageName
            Me.autoPostBack = autoPostBack
        End Sub
    End Class

    ''' <summary>One tab of a jqTabs.</summary>
    Public Class Tab
        Public tabTitle As String = ""
        Public tabContent As String = ""
    End Class

    ''' <summary>
    ''' Tabs: a list of links to the tabs, then each tab as a &lt;div id='name_n'&gt; holding its title
    ''' (&lt;h3&gt;) and its content.
    ''' </summary>
    Public Class jqTabs
        Public width As Integer
        Public defaultTab As Boolean
        Public tabs As New List(Of Tab)
        Private ReadOnly name As String
        Private ReadOnly pageName As String

        Public Sub New(name As String, pageName As String)
            Me.name = name
            Me.pageName = pageName
        End Sub

        Public Function Build() As String
            Dim sb As New StringBuilder
            sb.Append("<div" & Attr("id", name) & If(width > 0, " style='width:" & width & "px'", "") & ">")
            sb.Append("<ul>")
            For i As Integer = 0 To tabs.Count - 1
                sb.Append("<li><a href='#" & Enc(name) & "_" & (i + 1) & "'>" & Enc(tabs(i).tabTitle) & "</a></li>")
            Next
            sb.Append("</ul>")
            For i As Integer = 0 To tabs.Count - 1
                sb.Append("<div id='" & Enc(name) & "_" & (i + 1) & "'><h3>" & Enc(tabs(i).tabTitle) & "</h3>" & tabs(i).tabContent & "</div>")
            Next
            sb.Append("</div>")
            Return sb.ToString
        End Function
    End Class

End Namespace

Namespace Scheduler.PageBuilderAndMenu

    ''' <summary>
    ''' A plug-in page: header, body and footer put together by BuildPage. postBackProc answers the page
    ''' commands the page added (a line "key=value" each) and clears them.
    ''' </summary>
    Public Class clsPageBuilder
        Public suppressDefaultFooter As Boolean
        Private ReadOnly header As New StringBuilder
        Private ReadOnly body As New StringBuilder
        Private ReadOnly footer As New StringBuilder
        Private ReadOnly commands As New NameValueCollection

        Public Sub New(pagename As String)
            Me.PageName = pagename
        End Sub

        Public Property PageName As String

        ''' <summary>Commands for the browser after a post, e.g. ("newpage", page).</summary>
        Protected ReadOnly Property pageCommands As NameValueCollection
            Get
                Return commands
            End Get
        End Property

        ''' <summary>Empties header, body and footer.</summary>
        Public Sub reset()
            header.Clear()
            body.Clear()
            footer.Clear()
        End Sub

        Public Sub AddHeader(html As String)
            header.Append(html)
        End Sub

        Public Sub AddBody(html As String)
            body.Append(html)
        End Sub

        Public Sub AddFooter(html As String)
            footer.Append(html)
        End Sub

        ''' <summary>Header, body, footer, then "&lt;/body&gt;&lt;/html&gt;" unless suppressDefaultFooter.</summary>
        Public Function BuildPage() As String
            Return header.ToString & body.ToString & footer.ToString & If(suppressDefaultFooter, "", "</body></html>")
        End Function

        Public Overridable Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
            Dim sb As New StringBuilder
            For Each key As String In commands.AllKeys
                For Each value As String In commands.GetValues(key)
                    sb.Append(key & "=" & value & vbLf)
                Next
            Next
            commands.Clear()
            Return sb.ToString
        End Function

        Public Shared Function DivStart(name As String, attributes As String) As String
            Return "<div" & Attr("id", name) & If(String.IsNullOrEmpty(attributes), "", " " & attributes) & ">"
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function
    End Class

End Namespace
