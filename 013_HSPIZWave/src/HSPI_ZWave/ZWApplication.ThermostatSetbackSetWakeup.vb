Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Queues a Thermostat Setback Set frame on the device's wake-up queue instead of sending it
    ''' now, so it goes out when the battery device next wakes. SetValue carries the setback type in
    ''' its thousands: 50 gives type 0 and state 50, 1050 gives type 1 and state 50, and 1950 gives
    ''' type 2 and state -50.
    ''' </summary>
    Friend Shared Function THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET_Wakeup(ByVal SetValue As Short, ByRef zd As clsZWaveDevice) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        Dim r() As Byte

        Dim p1 As Byte
        Dim p2 As Byte

        ' Setpoint:
        '   The value is a 10^1 fixed point value.
        'Values -128 through 122 are sent with setback type 0.
        'Values 872 through 1122 are sent with setback type 1.
        'Values 1872 through 2122 are sent with setback type 2.

        Select Case SetValue
            ' Values outside the three bands queue nothing and return False.
            Case -128 To 122, 872 To 1122, 1872 To 2122
                ' valid value
            Case Else
                Return False
        End Select

        ' The band sets p1 and the state is the offset from 0, 1000 or 2000. For example, 880
        ' gives type 1 and c = -120.
        If SetValue < 200 Then
            '1 byte

            p1 = 0
            Select Case SetValue
                Case Is = -128
                    '10000000 binary = x80, change '1's and add 1 (two's complement)
                    p2 = &H80
                Case Is < 0
                    'negative value
                    '-12 through -1 degrees
                    Dim tmp As Integer
                    ' Worked example: -12 becomes 12 (0x0C), inverting gives 0xF3, and adding 1
                    ' gives 0xF4. The magnitude is always 1 to 128 here, so the Byte arithmetic
                    ' cannot overflow.
                    tmp = SetValue * -1
                    p2 = Convert.ToByte(tmp)
                    ' change '1's and add 1 (two's complement)
                    p2 = Not p2
                    p2 += 1
                Case Else
                    'positive value, same as above
                    p2 = Convert.ToByte(SetValue)
            End Select

        ElseIf SetValue < 1200 Then
            '2 bytes

            Dim c As Integer
            c = SetValue - 1000
            p1 = 1
            Select Case c
                Case Is = -128
                    '10000000 binary = x80, change '1's and add 1 (two's complement)
                    p2 = &H80
                Case Is < 0
                    'negative value
                    Dim tmp As Integer
                    tmp = c * -1
                    p2 = Convert.ToByte(tmp)
                    ' change '1's and add 1 (two's complement)
                    p2 = Not p2
                    p2 += 1
                Case Else
                    'positive value, same as above
                    p2 = Convert.ToByte(c)
            End Select

        Else

            Dim c As Integer
            c = SetValue - 2000
            p1 = 2
            Select Case c
                Case Is = -128
                    '10000000 binary = x80, change '1's and add 1 (two's complement)
                    p2 = &H80
                Case Is < 0
                    'negative value
                    Dim tmp As Integer
                    tmp = c * -1
                    p2 = Convert.ToByte(tmp)
                    ' change '1's and add 1 (two's complement)
                    p2 = Not p2
                    p2 += 1
                Case Else
                    'positive value, same as above
                    p2 = Convert.ToByte(c)
            End Select

        End If

        r = FrameGenerator.Zw_ThermostatSetbackSetFrame(p1, p2)

        Dim SetbackType As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE
        ' The type and state are cast to enums only to build the log text. The frame is already
        ' built from p1 and p2.
        SetbackType = p1
        Dim SetbackTypeText As String
        SetbackTypeText = SetbackType.ToString.Replace("_", " ")
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE), p1) Then
            SetbackTypeText = "(Unknown)"
        End If

        Dim SetbackState As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE
        SetbackState = p2
        Dim SetbackStateTxt As String
        SetbackStateTxt = SetbackState.ToString.Replace("_", " ")
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE), p2) Then
            'not defined...Let's see if it's a value or it's an unknown
            Dim v As SByte
            ' Reads the state byte as signed, so 0xF4 is shown as -12.
            v = CSByte(If(p2 > 127, CInt(p2) - 256, CInt(p2)))
            Select Case v
                Case -128 To 120
                    Dim DegreesF As Double
                    DegreesF = v / 10.0
                    SetbackStateTxt = "Setback " & DegreesF.ToString & " Degrees"

                Case Else
                    SetbackStateTxt = "(Unknown)"

            End Select
        Else
            If SetbackStateTxt.ToLower.StartsWith("x12") Then
                SetbackStateTxt = "(Reserved/Unused State)"
            End If
        End If

        ' The queue is created on first use. Items stay in it until the device wakes.
        If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
        Dim wi As New clsWakeUp_Queue_Item
        wi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
        wi.send_bytes = r
        Dim Queued As Boolean = False
        Try
            zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
            Queued = True

            LogInfo(zd.API(Nothing).gFriendlyName & ": Thermostat Setback Mode: " & SetbackTypeText & ", State: " & SetbackStateTxt & " has been added to the Wake-Up queue for " & DeviceName(zd), Nothing, "")
        Catch ex As Exception
            ' Enqueue runs before LogInfo, so an exception while logging still returns True
            ' because the frame is already queued.
            Return Queued
        End Try

        Return True

    End Function

End Class
End Namespace
