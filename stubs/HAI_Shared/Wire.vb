' Stands in for the message format of HAI's panel library (HAI_Shared). This is the one place that lays out the
' bytes; the library and the panel stand-in (stubs/Panel) both build and read messages through it.
'
' A message:  [0] enuOmniLinkMessageType.OmniLink2, [1] count of the bytes after [1], [2] enuOmniLink2MessageType,
'             then the data: numbers of two bytes each (high byte first) in the order below, and for some a text
'             (ASCII) to the end of the message.
' On the TCP link every message goes in a frame: one sequence byte, then the message. A request carries 1..255 and
' its one reply carries the same number back; 0 marks a message the panel starts (unsolicited).
'
'   Login                    text: controller key, 32 hex digits
'   LoginAccepted            Model
'   LoginRefused             -
'   RequestSystemInformation -
'   SystemInformation        Model, Major, Minor, Revision, TimeZone (hours, two's complement); text: model name
'   RequestSystemStatus      -
'   SystemStatus             Year (2 digits), Month, Day, Hour, Minute, Second, DaylightSaving
'   RequestProperties        ObjectType, Number
'   Properties               ObjectType, one record; text: name
'   EndOfData                -   (the answer to RequestProperties for a number the panel does not have)
'   RequestExtendedStatus    ObjectType, First, Last
'   ExtendedStatus           ObjectType, records (one per object)
'   Status                   ObjectType (Area), records
'   Command                  Command (enuUnitCommand), Parameter1, Parameter2 (the area)
'   EnableNotifications      1 (on) or 0 (off)
'   SetTime                  Year (2 digits), Month, Day, DayOfWeek (Sunday 0), Hour, Minute, DaylightSaving
'   RequestValidateCode      Area, Digit1, Digit2, Digit3, Digit4
'   Acknowledge              -
'   NegativeAcknowledge      -   (the answer to anything the panel does not do)
'
' Records:  zone  Number, Status (0 NOT READY, 1 SECURE, 2 TROUBLE), Loop, ZoneType, Area
'           area  Number, Mode (enuSecurityMode)

Imports System.IO
Imports System.Text

Public Module Wire

    Public Const ZoneRecordSize As Integer = 5
    Public Const AreaRecordSize As Integer = 2

    Public Function Pack(ByVal Type As enuOmniLink2MessageType, ByVal Fields() As Integer, Optional ByVal Text As String = "") As Byte()
        Dim tail() As Byte = Encoding.ASCII.GetBytes(Text)
        Dim B(2 + Fields.Length * 2 + tail.Length) As Byte
        B(0) = enuOmniLinkMessageType.OmniLink2
        B(1) = CByte(B.Length - 2)
        B(2) = Type
        For k As Integer = 0 To Fields.Length - 1
            B(3 + 2 * k) = CByte((Fields(k) >> 8) And &HFF)
            B(4 + 2 * k) = CByte(Fields(k) And &HFF)
        Next
        tail.CopyTo(B, 3 + Fields.Length * 2)
        Return B
    End Function

    ' The k-th number of the data (0-based), 0 to 65535.
    Public Function Field(ByVal B() As Byte, ByVal k As Integer) As Integer
        Return CInt(B(3 + 2 * k)) * 256 + B(4 + 2 * k)
    End Function

    ' The count of numbers in a message that has no text.
    Public Function FieldCount(ByVal B() As Byte) As Integer
        Return (B.Length - 3) \ 2
    End Function

    ' The text after the first k numbers.
    Public Function Text(ByVal B() As Byte, ByVal k As Integer) As String
        Return Encoding.ASCII.GetString(B, 3 + 2 * k, B.Length - 3 - 2 * k)
    End Function

    Public Function RecordSize(ByVal ObjectType As Integer) As Integer
        Return If(ObjectType = enuObjectType.Zone, ZoneRecordSize, AreaRecordSize)
    End Function

    ' Field k of record i of a Properties, ExtendedStatus or Status message (after its ObjectType).
    Public Function RecordField(ByVal B() As Byte, ByVal i As Integer, ByVal k As Integer) As Integer
        Return Field(B, 1 + i * RecordSize(Field(B, 0)) + k)
    End Function

    Public Function RecordCount(ByVal B() As Byte) As Integer
        Return (FieldCount(B) - 1) \ RecordSize(Field(B, 0))
    End Function

    Public Function StatusText(ByVal Status As Integer) As String
        Select Case Status
            Case 0 : Return "NOT READY"
            Case 1 : Return "SECURE"
            Case Else : Return "TROUBLE"
        End Select
    End Function

    Public Sub WriteFrame(ByVal S As Stream, ByVal Sequence As Integer, ByVal Message() As Byte)
        Dim frame(Message.Length) As Byte
        frame(0) = CByte(Sequence)
        Message.CopyTo(frame, 1)
        S.Write(frame, 0, frame.Length)
        S.Flush()
    End Sub

    ' The next message, or Nothing when the other end has closed the link.
    Public Function ReadFrame(ByVal S As Stream, ByRef Sequence As Integer) As Byte()
        Dim head() As Byte = ReadBytes(S, 3)
        If head Is Nothing Then Return Nothing
        Dim rest() As Byte = ReadBytes(S, head(2))
        If rest Is Nothing Then Return Nothing
        Sequence = head(0)
        Dim B(1 + rest.Length) As Byte
        B(0) = head(1)
        B(1) = head(2)
        rest.CopyTo(B, 2)
        Return B
    End Function

    Private Function ReadBytes(ByVal S As Stream, ByVal Count As Integer) As Byte()
        Dim buffer(Count - 1) As Byte
        Dim got As Integer = 0
        While got < Count
            Dim n As Integer = S.Read(buffer, got, Count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

End Module
