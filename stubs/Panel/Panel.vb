' Stands in for the security panel device. mono Panel.exe <panel file> <port> listens on 127.0.0.1:<port> and
' serves sessions of the panel library's link (message layouts in stubs/HAI_Shared/Wire.vb), one thread a session.
' Typed lines play sensors and the keypad: zone <n> secure|notready|trouble, area <n> <mode>, status.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports HAI_Shared

''' <summary>
''' Load fills the tables from the panel file, adding unnamed zones for any gaps below the highest
''' listed number, before any session is served. A session must first send a Login whose text
''' matches the key, ignoring case; only then does it join Sessions. After that, every request frame
''' gets one reply from Answer, written under Gate, so replies and pushed frames on one link go out
''' one at a time. Area commands and typed zone or area changes push an ExtendedStatus frame, with
''' sequence 0, to each session that turned notifications on. The clock is kept only as an offset
''' from UTC, first from the timezone, later from SetTime.
''' </summary>
Module Program

    Class Area
        Public Number As Integer
        Public Name As String
        Public Mode As enuSecurityMode = enuSecurityMode.Off
    End Class

    Class Zone
        Public Number As Integer
        Public Name As String = ""
        Public Type As enuZoneType
        Public Area As Integer = 1
        Public Status As Integer = 1
        Public [Loop] As Integer = LoopReading(1)
    End Class

    Class Session
        Public Number As Integer
        Public Link As Stream
        Public Notify As Boolean
    End Class

    Private ModelNumber, Major, Minor, Revision, TimeZone As Integer
    Private ModelName As String = ""
    Private Key As String = ""
    Private ReadOnly Areas As New SortedDictionary(Of Integer, Area)
    Private ReadOnly Zones As New SortedDictionary(Of Integer, Zone)
    ' The clock is UTC plus this offset; DaylightSaving is kept as SetTime gives it.
    Private ClockOffset As TimeSpan
    Private DaylightSaving As Integer
    Private ReadOnly Sessions As New List(Of Session)
    ' Guards all the panel's state.
    Private ReadOnly Gate As New Object

    Sub Main(ByVal args() As String)
        Load(args(0))
        Dim port As Integer = CInt(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Say("Listening on 127.0.0.1:" & port)
        Dim keypad As New Thread(AddressOf Keyboard)
        keypad.IsBackground = True
        keypad.Start()
        Dim count As Integer = 0
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            count += 1
            Dim s As New Session With {.Number = count, .Link = client.GetStream()}
            Dim t As New Thread(Sub() Serve(client, s))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Load(ByVal File As String)
        For Each raw As String In IO.File.ReadAllLines(File)
            Dim line As String = raw.Split("#"c)(0).Trim()
            If line = "" Then Continue For
            Dim w() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case w(0).ToLower()
                Case "model"
                    ModelNumber = CInt(w(1))
                    ModelName = String.Join(" ", w, 2, w.Length - 2)
                Case "version"
                    Major = CInt(w(1)) : Minor = CInt(w(2)) : Revision = CInt(w(3))
                Case "timezone"
                    TimeZone = CInt(w(1))
                Case "key"
                    Key = w(1).ToUpper()
                Case "area"
                    Areas(CInt(w(1))) = New Area With {.Number = CInt(w(1)), .Name = String.Join(" ", w, 2, w.Length - 2)}
                Case "zone"
                    Zones(CInt(w(1))) = New Zone With {.Number = CInt(w(1)), .Type = [Enum].Parse(GetType(enuZoneType), w(2), True),
                                                       .Area = CInt(w(3)), .Name = String.Join(" ", w, 4, w.Length - 4)}
            End Select
        Next
        ' Every number up to the highest is a zone; those not listed have no name.
        For n As Integer = 1 To If(Zones.Count = 0, 0, Zones.Keys.Max())
            If Not Zones.ContainsKey(n) Then Zones(n) = New Zone With {.Number = n}
        Next
        ClockOffset = TimeSpan.FromHours(-TimeZone)
    End Sub

    Private Sub Serve(ByVal Client As TcpClient, ByVal S As Session)
        Try
            Dim seq As Integer
            Dim B() As Byte = Wire.ReadFrame(S.Link, seq)
            If B Is Nothing Then Return
            If B(2) <> enuOmniLink2MessageType.Login OrElse Wire.Text(B, 0).ToUpper() <> Key Then
                Say("Session " & S.Number & " login refused")
                Wire.WriteFrame(S.Link, seq, Wire.Pack(enuOmniLink2MessageType.LoginRefused, {}))
                Return
            End If
            Say("Session " & S.Number & " logged in")
            SyncLock Gate
                Sessions.Add(S)
                Wire.WriteFrame(S.Link, seq, Wire.Pack(enuOmniLink2MessageType.LoginAccepted, {ModelNumber}))
            End SyncLock
            Do
                B = Wire.ReadFrame(S.Link, seq)
                If B Is Nothing Then Exit Do
                SyncLock Gate
                    Wire.WriteFrame(S.Link, seq, Answer(S, B))
                End SyncLock
            Loop
        Catch ex As Exception
            ' The session broke, or sent what the panel cannot read.
            Say("Session " & S.Number & " error: " & ex.Message)
        Finally
            SyncLock Gate
                Sessions.Remove(S)
            End SyncLock
            Client.Close()
            Say("Session " & S.Number & " closed")
        End Try
    End Sub

    ' The reply to a request (called under Gate).
    Private Function Answer(ByVal S As Session, ByVal B() As Byte) As Byte()
        Select Case CType(B(2), enuOmniLink2MessageType)
            Case enuOmniLink2MessageType.RequestSystemInformation
                Return Wire.Pack(enuOmniLink2MessageType.SystemInformation, {ModelNumber, Major, Minor, Revision, TimeZone}, ModelName)

            Case enuOmniLink2MessageType.RequestSystemStatus
                Dim c As Date = Clock()
                Return Wire.Pack(enuOmniLink2MessageType.SystemStatus, {c.Year Mod 100, c.Month, c.Day, c.Hour, c.Minute, c.Second, DaylightSaving})

            Case enuOmniLink2MessageType.RequestProperties
                Dim n As Integer = Wire.Field(B, 1)
                If Wire.Field(B, 0) = enuObjectType.Area AndAlso Areas.ContainsKey(n) Then
                    Return Wire.Pack(enuOmniLink2MessageType.Properties, {enuObjectType.Area, n, Areas(n).Mode}, Areas(n).Name)
                ElseIf Wire.Field(B, 0) = enuObjectType.Zone AndAlso Zones.ContainsKey(n) Then
                    Return Wire.Pack(enuOmniLink2MessageType.Properties, ZoneFields(Zones(n)), Zones(n).Name)
                End If
                Return Wire.Pack(enuOmniLink2MessageType.EndOfData, {})

            Case enuOmniLink2MessageType.RequestExtendedStatus
                Dim fields As New List(Of Integer) From {Wire.Field(B, 0)}
                For n As Integer = Wire.Field(B, 1) To Wire.Field(B, 2)
                    If Wire.Field(B, 0) = enuObjectType.Area AndAlso Areas.ContainsKey(n) Then fields.AddRange({n, Areas(n).Mode})
                    If Wire.Field(B, 0) = enuObjectType.Zone AndAlso Zones.ContainsKey(n) Then fields.AddRange(ZoneFields(Zones(n)).Skip(1))
                Next
                Return Wire.Pack(enuOmniLink2MessageType.ExtendedStatus, fields.ToArray())

            Case enuOmniLink2MessageType.Command
                Dim command As enuUnitCommand = Wire.Field(B, 0)
                Dim n As Integer = Wire.Field(B, 2)
                Say("Command " & command.ToString() & " area " & n)
                Dim mode As enuSecurityMode
                Select Case command
                    Case enuUnitCommand.DisarmToOff : mode = enuSecurityMode.Off
                    Case enuUnitCommand.ArmToDay : mode = enuSecurityMode.Day
                    Case enuUnitCommand.ArmToNight : mode = enuSecurityMode.Night
                    Case enuUnitCommand.ArmToAway : mode = enuSecurityMode.Away
                    Case enuUnitCommand.ArmToVacation : mode = enuSecurityMode.Vacation
                    Case enuUnitCommand.ArmToDayInstant : mode = enuSecurityMode.DayInst
                    Case enuUnitCommand.ArmToNightDelayed : mode = enuSecurityMode.NightDly
                    Case Else : Return Wire.Pack(enuOmniLink2MessageType.NegativeAcknowledge, {})
                End Select
                If Not Areas.ContainsKey(n) Then Return Wire.Pack(enuOmniLink2MessageType.NegativeAcknowledge, {})
                SetArea(Areas(n), mode)
                Return Wire.Pack(enuOmniLink2MessageType.Acknowledge, {})

            Case enuOmniLink2MessageType.EnableNotifications
                S.Notify = Wire.Field(B, 0) <> 0
                Say("Session " & S.Number & " notifications " & If(S.Notify, "on", "off"))
                Return Wire.Pack(enuOmniLink2MessageType.Acknowledge, {})

            Case enuOmniLink2MessageType.SetTime
                Dim t As New Date(2000 + Wire.Field(B, 0), Wire.Field(B, 1), Wire.Field(B, 2), Wire.Field(B, 4), Wire.Field(B, 5), 0)
                ClockOffset = t - Date.UtcNow
                DaylightSaving = Wire.Field(B, 6)
                Say("Clock set to " & t.ToString("yyyy-MM-dd HH:mm:ss"))
                Return Wire.Pack(enuOmniLink2MessageType.Acknowledge, {})
        End Select
        Return Wire.Pack(enuOmniLink2MessageType.NegativeAcknowledge, {})
    End Function

    ' Zone record fields after the object type (Wire.vb).
    Private Function ZoneFields(ByVal Z As Zone) As Integer()
        Return {enuObjectType.Zone, Z.Number, Z.Status, Z.Loop, Z.Type, Z.Area}
    End Function

    Private Function LoopReading(ByVal Status As Integer) As Integer
        ' An open circuit, a normal one, a short.
        Return {255, 127, 0}(Status)
    End Function

    Private Function Clock() As Date
        Return Date.UtcNow + ClockOffset
    End Function

    ' Sets an area's mode and sends it to the sessions that asked for notifications (called under Gate).
    Private Sub SetArea(ByVal A As Area, ByVal Mode As enuSecurityMode)
        A.Mode = Mode
        Say("Area " & A.Number & " '" & A.Name & "' " & A.Mode.ToString())
        Notify(Wire.Pack(enuOmniLink2MessageType.ExtendedStatus, {enuObjectType.Area, A.Number, A.Mode}))
    End Sub

    Private Sub Notify(ByVal Message() As Byte)
        For Each s As Session In Sessions
            If s.Notify Then
                Try
                    Wire.WriteFrame(s.Link, 0, Message)
                Catch ex As IOException
                End Try
            End If
        Next
    End Sub

    ' Typed lines; at the end of input the panel goes on serving.
    Private Sub Keyboard()
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Return
            Dim w() As String = line.Trim().ToLower().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 Then Continue Do
            SyncLock Gate
                Dim n As Integer
                Dim mode As enuSecurityMode
                Dim status As Integer = Array.IndexOf({"notready", "secure", "trouble"}, If(w.Length > 2, w(2), ""))
                If w(0) = "status" Then
                    For Each a As Area In Areas.Values
                        Say("Area " & a.Number & " '" & a.Name & "' " & a.Mode.ToString())
                    Next
                    For Each z As Zone In Zones.Values
                        Say("Zone " & z.Number & " '" & z.Name & "' " & Wire.StatusText(z.Status))
                    Next
                    Say("Clock " & Clock().ToString("yyyy-MM-dd HH:mm:ss"))
                ElseIf w.Length = 3 AndAlso w(0) = "zone" AndAlso Integer.TryParse(w(1), n) AndAlso Zones.ContainsKey(n) AndAlso status >= 0 Then
                    Dim z As Zone = Zones(n)
                    z.Status = status
                    z.Loop = LoopReading(status)
                    Say("Zone " & z.Number & " '" & z.Name & "' " & Wire.StatusText(z.Status))
                    Notify(Wire.Pack(enuOmniLink2MessageType.ExtendedStatus, ZoneFields(z)))
                ElseIf w.Length = 3 AndAlso w(0) = "area" AndAlso Integer.TryParse(w(1), n) AndAlso Areas.ContainsKey(n) AndAlso
                       [Enum].TryParse(w(2), True, mode) AndAlso Not IsNumeric(w(2)) Then
                    SetArea(Areas(n), mode)
                Else
                    Say("Unknown input (zone <n> secure|notready|trouble, area <n> <mode>, status): " & line)
                End If
            End SyncLock
        Loop
    End Sub

    Private Sub Say(ByVal Line As String)
        Console.WriteLine(Line)
        Console.Out.Flush()
    End Sub

End Module
