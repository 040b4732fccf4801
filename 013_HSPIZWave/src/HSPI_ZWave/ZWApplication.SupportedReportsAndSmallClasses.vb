' Decodes two kinds of capability bitmask reports into lists of values, and holds a set of small
' helper types. The two shared functions take a raw command frame and check its header bytes. They
' then walk each bitmask byte bit by bit and turn every set bit into a numbered entry, returning
' Nothing rather than an empty array when nothing qualifies. The helper classes cache bit flags
' and small byte records: controller capability and function-support bitmasks, a per-command-class
' table of use flags and versions, and a last-working-route record read through guarded
' properties. Two classes wrap work meant for another thread: one runs an interface reassignment
' and exposes Running and Result for polling, and the other starts a full or reduced optimization
' on a supplied clsZwave.
Option Explicit On
Imports Zensys.ZWave
Namespace HSPI_ZWave
    Partial Friend Class ZWApplication
        ''' <summary>
        ''' Returns the event numbers the report marks as supported for Notify_Type, keeping only
        ''' those defined in that type's event enum (every set bit for First). It returns Nothing on
        ''' a bad header, a type mismatch, a short frame, an exception or an empty result. Example:
        ''' {&amp;H71, 2, type, 1, &amp;H06} has one bitmask byte with bits 1 and 2 set and yields
        ''' {1, 2} when both are defined.
        ''' </summary>
        Friend Shared Function Handle_Notification_Event_Supported_Report(Notify_Type As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE, bteIN() As Byte) As Byte()
            Dim lstOut As List(Of Byte) = New List(Of Byte)
            If bteIN Is Nothing Then Return Nothing
            If bteIN.Length < 3 Then Return Nothing
            ' Byte 0 must be &H71 and byte 1 must be 2; any other frame is rejected without
            ' logging.
            If bteIN(0) <> &H71 Then Return Nothing
            If bteIN(1) <> 2 Then Return Nothing
            ' A report for a different type is logged as an error instead of being decoded against
            ' this type's enum.
            If bteIN(2) <> Notify_Type Then
                Dim SMsg As String = "Notification Events Supported by Notification Type " & Notify_Type.ToString & " do not match that notification type."
                Util.LogError(SMsg, Nothing, "")
                Return Nothing
            End If
            ' The low five bits of byte 3 give the number of bitmask bytes that follow, so there
            ' are at most 31 of them and event numbers reach at most 247.
            Dim Num_Bit_Fields As Integer = (bteIN(3) And &H1F)
            ' The frame must hold the 4 header bytes plus every announced bitmask byte; for
            ' example, a count of 2 needs a Length of 6 or more.
            If bteIN.Length < Num_Bit_Fields + 4 Then
                Dim SMsg As String = "Notification Events Supported report received is short for notification type " & Notify_Type.ToString
                Util.LogWarning(SMsg, Nothing, "")
                Return Nothing
            End If
            Try
                ' Bitmask bytes sit at indexes 4 through 3 + count, and bit s of byte i stands for
                ' event number (i - 4) * 8 + s.
                For shfe_counter As Integer = 4 To 3 + Num_Bit_Fields
                    For s_counter As Integer = 0 To 7
                        If (1 << s_counter And bteIN(shfe_counter)) Then
                            ' Example: bit 3 of the second bitmask byte (index 5) gives (5 - 4) *
                            ' 8 + 3 = 11.
                            Dim id As Integer = (shfe_counter - 4) * 8 + s_counter
                            Dim bid As Byte
                            Try
                                ' With the five-bit count the number stays within a byte, but any
                                ' conversion failure maps to 0, which the next checks drop.
                                bid = Convert.ToByte(id)
                            Catch ex As System.Exception
                                bid = 0
                            End Try
                            ' Event number 0 (bit 0 of the first bitmask byte) is never reported.
                            If id = 0 Then Continue For
                            If bid = 0 Then Continue For
                            ' Notification types with no Case here add nothing, so their reports
                            ' come back as Nothing.
                            Select Case Notify_Type
                                ' First accepts every set bit without an enum check; each other
                                ' listed type keeps only the numbers its own event enum defines.
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.First
                                    lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL), bid) Then lstOut.Add(bid)
                                Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Light_Detected
                                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_LIGHT_DETECTED), bid) Then lstOut.Add(bid)
                            End Select

                        End If
                    Next
                Next
                ' An empty result is returned as Nothing, so callers must test for Nothing rather
                ' than for a zero length.
                If lstOut.Count > 0 Then Return lstOut.ToArray() Else Return Nothing
            Catch ex As Exception
                Util.LogDebug("Exception in Notification_Event_Supported_Report: " + ex.Message, Nothing, "")
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the sensor types marked in a supported-sensor report, or Nothing when the frame
        ''' is rejected, no type qualifies or an exception occurs. Unlike the notification decoder
        ''' there is no count byte: every byte from index 2 to the end is read as bitmask. Example:
        ''' {&amp;H31, 2, &amp;H05} has bits 0 and 2 set and yields types 1 and 3.
        ''' </summary>
        Friend Shared Function Handle_SensorMultilevel_Supported_Report(bteIN() As Byte) As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type()
            Dim lstOut As List(Of ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) = New List(Of ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)()
            If bteIN Is Nothing Then Return Nothing
            If bteIN.Length < 3 Then Return Nothing
            ' Byte 0 must be &H31 and byte 1 must be 2; otherwise the frame is ignored without
            ' logging.
            If bteIN(0) <> &H31 Then Return Nothing
            If bteIN(1) <> 2 Then Return Nothing
            Try
                For shfe_counter As Integer = 2 To bteIN.Length - 1
                    For s_counter As Integer = 0 To 7
                        If (2 ^ s_counter And bteIN(shfe_counter)) <> 0 Then
                            ' Numbering starts at 1 here: bit s of byte i maps to (i - 2) * 8 + s
                            ' + 1, so bit 0 of index 3 is type 9.
                            Dim id As Integer = (shfe_counter - 2) * 8 + s_counter + 1
                            Dim zmst As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type = Nothing
                            Try
                                ' The number reaches Enum.Parse as text; any parse failure falls
                                ' into the catch below.
                                zmst = CType([Enum].Parse(GetType(ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type), id), ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
                            Catch ex As Exception
                                zmst = CType(255, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
                            End Try
                            ' 255 is the marker for an unusable value, so it is never added,
                            ' whether it came from the catch or from the bitmask itself.
                            If zmst <> CType(255, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) Then lstOut.Add(zmst)
                        End If
                    Next
                Next
                If lstOut.Count > 0 Then
                    Return lstOut.ToArray()
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Util.LogDebug("Exception in Handle_SensorMultilevel_Supported_Report: " + ex.Message, Nothing, "")
            End Try
            ' Reached only after an exception has been logged.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Plain record pairing a command number with a label and a description; both strings start
    ''' empty, so they are not Nothing after construction.
    ''' </summary>
    Friend Class clsSimpleAVCommandRec
        Public CommandNo As Integer
        Public Label As String = ""
        Public Description As String = ""
    End Class
    ''' <summary>
    ''' Serializable record of a scene number and three bytes of supported-key flags.
    ''' </summary>
    <Serializable()> Friend Class clsCentralSceneKeys
        Public SceneNumber As Byte
        Public Supported_Keys_1 As Byte
        Public Supported_Keys_2 As Byte
        Public Supported_Keys_3 As Byte

    End Class
    ''' <summary>
    ''' Holds one byte of controller capability flags plus a marker for whether it has been set, so
    ''' callers can tell "not yet known" apart from "no capabilities".
    ''' </summary>
    Class clsControllerCaps
        Private mvarCap As Byte
        Private mvarCapSet As Boolean
        Friend ReadOnly Property CapsSet() As Boolean
            Get
                Return mvarCapSet
            End Get
        End Property
        Friend Sub Reset()
            mvarCap = 0
            mvarCapSet = False
        End Sub
        ''' <summary>
        ''' Storing any value, including 0, marks the capabilities as known until Reset is called.
        ''' </summary>
        Friend WriteOnly Property SetValue() As Byte
            Set(ByVal Value As Byte)
                mvarCap = Value
                mvarCapSet = True
            End Set
        End Property
        ''' <summary>
        ''' Three-way answer: Unknown before SetValue, then Yes only when every bit of What is
        ''' present in the stored byte. Example: a stored &amp;H0A gives Yes for &amp;H02 and
        ''' &amp;H0A, and No for &amp;H04 and &amp;H06; What = 0 gives Yes once the byte is set.
        ''' </summary>
        Default Friend ReadOnly Property Has(What As Zensys.ZWave.Enums.ControllerCapabilities) As CapResult
            Get
                If Not mvarCapSet Then
                    Return CapResult.Unknown
                ElseIf (mvarCap And What) = What Then
                    Return CapResult.Yes
                Else
                    Return CapResult.No
                End If
            End Get
        End Property
        ''' <summary>
        ''' Lists each enum member that Has answers Yes for, or an empty list (not Nothing) before
        ''' SetValue. A member combining several bits appears only when all of its bits are set.
        ''' </summary>
        Friend Function AllCaps() As List(Of Zensys.ZWave.Enums.ControllerCapabilities)
            Dim ret As New List(Of Zensys.ZWave.Enums.ControllerCapabilities)
            If Not mvarCapSet Then Return ret
            For Each en As Zensys.ZWave.Enums.ControllerCapabilities In [Enum].GetValues(GetType(Zensys.ZWave.Enums.ControllerCapabilities))
                If Me.Has(en) = CapResult.Yes Then ret.Add(en)
            Next
            Return ret
        End Function
        ''' <summary>
        ''' Yes is the zero value, so an unassigned CapResult variable reads as Yes.
        ''' </summary>
        Friend Enum CapResult
            Yes = 0
            No = 1
            Unknown = 2
        End Enum
        Public Sub New()
            mvarCapSet = False
        End Sub
    End Class
    ''' <summary>
    ''' Holds the raw function-support bitmask reported by the controller and answers whether a
    ''' given function number is marked in it.
    ''' </summary>
    Friend Class clsControllerSupports
        Private DataBytes() As Byte
        Friend ReadOnly Property Loaded() As Boolean
            Get
                ' Loaded stays False until BytesInput has stored a non-empty array.
                If DataBytes Is Nothing Then
                    Return False
                ElseIf DataBytes.Length < 1 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' Rejects Nothing or an empty array and keeps any earlier data in that case. Otherwise it
        ''' keeps a reference to the caller's array, so later changes to that array are seen by
        ''' Supports.
        ''' </summary>
        Friend Function BytesInput(ByVal BIn() As Byte) As Boolean
            If BIn Is Nothing Then Return False
            If BIn.Length < 1 Then Return False
            DataBytes = BIn
            Return True
        End Function
        ''' <summary>
        ''' Function number n maps to bit (n - 1) Mod 8 of byte (n - 1) \ 8; for example, n = 19
        ''' gives byte 2, bit 2, mask &amp;H04. None, numbers past the stored bytes and any
        ''' exception give False. Calling before BytesInput throws on the Nothing array, which the
        ''' catch turns into a console line and False.
        ''' </summary>
        Friend Function Supports(ByVal Func As Zensys.ZWave.Enums.FUNC) As Boolean
            Try
                If Func = Zensys.ZWave.Enums.FUNC.None Then Return False
                Dim Increment As Integer = CInt(Func) - 1
                Dim ArrayIndex As Integer
                Try
                    ' The catch sets -1, which the next check turns into False.
                    ArrayIndex = CInt(Fix(Increment / 8))
                Catch ex As System.Exception
                    ArrayIndex = -1
                End Try
                If ArrayIndex < 0 Then Return False
                ' Subtracting the byte's first bit number leaves a bit position from 0 to 7 within
                ' that byte.
                Dim BitToFlip As Integer = ArrayIndex * 8
                BitToFlip = Increment - BitToFlip
                Dim BitMask As Byte = CByte(1 << BitToFlip)
                If ArrayIndex > DataBytes.Length - 1 Then Return False
                If (DataBytes(ArrayIndex) And BitMask) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                Console.WriteLine("Z-Wave error in clsControllerSupports.Supports: " & ex.Message)
                Return False
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Fixed table of how each command class is used: a set of CCUseType flags and a version byte,
    ''' both indexed by the command class number.
    ''' </summary>
    Friend Class clsCommandClassUse
        ''' <summary>
        ''' Each value is a single bit, so several combine per class; for example, Controlled Or
        ''' Supported Or ReportBuf is &amp;H10 + &amp;H08 + &amp;H01 = &amp;H19.
        ''' </summary>
        Enum CCUseType
            ReportBuf = &H1
            Device = &H2
            NodeChangeEvent = &H4
            Supported = &H8
            Controlled = &H10
        End Enum
        ''' <summary>
        ''' An upper bound of 256 gives 257 slots, so every byte value indexes the arrays. Classes
        ''' the constructor does not set keep flags 0 and version 0.
        ''' </summary>
        Private mvarData(256) As UInt16
        Private mvarVersion(256) As Byte
        ''' <summary>
        ''' Default property: an indexer call with a command class returns its table version, which
        ''' is 0 for classes not in the table.
        ''' </summary>
        Default Public ReadOnly Property Version(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Byte
            Get
                Return mvarVersion(CByte(CC))
            End Get
        End Property
        ''' <summary>
        ''' Each Is property tests one flag bit, and returns False for classes without that bit or
        ''' when the lookup throws.
        ''' </summary>
        Public ReadOnly Property IsDevice(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
            Get
                Try
                    Return ((mvarData(CByte(CC)) And CCUseType.Device) > 0)
                Catch ex As System.Exception
                    Return False
                End Try
            End Get
        End Property
        Public ReadOnly Property IsReportQ(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
            Get
                Try
                    Return ((mvarData(CByte(CC)) And CCUseType.ReportBuf) > 0)
                Catch ex As System.Exception
                    Return False
                End Try
            End Get
        End Property
        Public ReadOnly Property IsNodeChangeEvent(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
            Get
                Try
                    Return ((mvarData(CByte(CC)) And CCUseType.NodeChangeEvent) > 0)
                Catch ex As System.Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' IsSupported and IsControlled index with Convert.ToInt32 rather than CByte, so a value
        ''' above 256 fails on the array bounds and is caught as False.
        ''' </summary>
        Public ReadOnly Property IsSupported(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
            Get
                Try
                    Return ((mvarData(Convert.ToInt32(CC)) And CCUseType.Supported) > 0)
                Catch ex As System.Exception
                    Return False
                End Try
            End Get
        End Property
        Public ReadOnly Property IsControlled(ByVal CC As Zensys.ZWave.CommandClasses.Types) As Boolean
            Get
                Try
                    Return ((mvarData(Convert.ToInt32(CC)) And CCUseType.Controlled) > 0)
                Catch ex As System.Exception
                    Return False
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Collects the byte value of every enum member that has the Supported flag. Value 0 is
        ''' skipped even though the table sets flags for it, and Contains stops members that share a
        ''' value from being listed twice.
        ''' </summary>
        Public ReadOnly Property GetSupported() As List(Of Byte)
            Get
                Dim res As New List(Of Byte)
                For Each en As Zensys.ZWave.CommandClasses.Types In [Enum].GetValues(GetType(Zensys.ZWave.CommandClasses.Types))
                    If CByte(en) = 0 Then Continue For
                    If IsSupported(en) Then
                        If Not res.Contains(CByte(en)) Then res.Add(CByte(en))
                    End If
                Next
                Return res
            End Get
        End Property
        ''' <summary>
        ''' Same walk as GetSupported, testing the Controlled flag instead.
        ''' </summary>
        Public ReadOnly Property GetControlled() As List(Of Byte)
            Get
                Dim res As New List(Of Byte)
                For Each en As Zensys.ZWave.CommandClasses.Types In [Enum].GetValues(GetType(Zensys.ZWave.CommandClasses.Types))
                    If CByte(en) = 0 Then Continue For
                    If IsControlled(en) Then
                        If Not res.Contains(CByte(en)) Then res.Add(CByte(en))
                    End If
                Next
                Return res
            End Get
        End Property
        ''' <summary>
        ''' Fills the table. Where a class is assigned more than once, the later line wins: &amp;H33
        ''' ends without NodeChangeEvent, and &amp;H60 ends at version 2.
        ''' </summary>
        Public Sub New()
            mvarData(&H22) = CCUseType.Supported Or CCUseType.NodeChangeEvent Or CCUseType.Device
            mvarVersion(&H22) = &H1
            mvarData(&H85) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H85) = &H2
            mvarData(&H9B) = CCUseType.ReportBuf
            mvarVersion(&H9B) = &H0
            mvarData(&H59) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H59) = &H2
            mvarData(&H66) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H66) = &H1
            mvarData(&H20) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.NodeChangeEvent Or CCUseType.ReportBuf
            mvarVersion(&H20) = &H1
            mvarData(&H50) = CCUseType.Device
            mvarVersion(&H50) = &H1
            mvarData(&H80) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H80) = &H1
            mvarData(&H5B) = CCUseType.Controlled Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H5B) = &H2
            mvarData(&H33) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H33) = &H1
            mvarData(&H46) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H46) = &H1
            mvarData(&H81) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H81) = &H1
            mvarData(&H70) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H70) = &H1
            mvarData(&H21) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H21) = &H1
            mvarData(&H56) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H56) = &H1
            mvarData(&H5A) = CCUseType.Controlled Or CCUseType.Supported
            mvarVersion(&H5A) = &H1
            mvarData(&H62) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H62) = &H1
            mvarData(&H4C) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H4C) = &H1
            mvarData(&H7A) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H7A) = &H2
            mvarData(&H82) = CCUseType.Controlled Or CCUseType.NodeChangeEvent
            mvarVersion(&H82) = &H1
            mvarData(&H87) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H87) = &H1
            mvarData(&H76) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device
            mvarVersion(&H76) = &H1
            mvarData(&H91) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H91) = &H1
            mvarData(&H72) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H72) = &H1
            mvarData(&H32) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H32) = &H4
            mvarData(&H35) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H35) = &H1
            ' The explicit 0 leaves &H51 with no flags and version 0, the same as a class that is
            ' not listed.
            mvarData(&H51) = 0
            mvarVersion(&H51) = &H0
            mvarData(&H60) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H60) = &H4
            mvarData(&H8E) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H8E) = &H2
            mvarData(&H8F) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H8F) = &H1
            ' Replaces the earlier &H60 entry, so its version becomes 2.
            mvarData(&H60) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H60) = &H2
            mvarData(&H0) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H0) = &H1
            mvarData(&H77) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H77) = &H1
            mvarData(&H71) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H71) = &H5
            mvarData(&H73) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H73) = &H1
            mvarData(&H75) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H75) = &H1
            mvarData(&H2B) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.NodeChangeEvent
            mvarVersion(&H2B) = &H1
            mvarData(&H2C) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.ReportBuf
            mvarVersion(&H2C) = &H1
            mvarData(&H2D) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H2D) = &H1
            mvarData(&H92) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H92) = &H1
            mvarData(&H98) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H98) = &H1
            mvarData(&H9F) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H9F) = &H1
            mvarData(&H6C) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H6C) = &H1
            mvarData(&H55) = CCUseType.Supported
            mvarVersion(&H55) = &H2
            mvarData(&H74) = CCUseType.Supported
            mvarVersion(&H74) = &H1
            mvarData(&H9C) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H9C) = &H1
            mvarData(&H30) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H30) = &H2
            mvarData(&H31) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H31) = &H7
            mvarData(&H94) = CCUseType.Controlled Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H94) = &H4
            mvarData(&H27) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H27) = &H1
            mvarData(&H25) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H25) = &H1
            ' Replaces the earlier &H33 entry, dropping NodeChangeEvent.
            mvarData(&H33) = CCUseType.Controlled Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H33) = &H1
            mvarData(&H26) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H26) = &H3
            mvarData(&H44) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H44) = &H4
            mvarData(&H45) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H45) = &H2
            mvarData(&H40) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H40) = &H2
            mvarData(&H42) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H42) = &H1
            mvarData(&H47) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H47) = &H1
            mvarData(&H43) = CCUseType.Controlled Or CCUseType.NodeChangeEvent Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H43) = &H2
            mvarData(&H8A) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H8A) = &H2
            mvarData(&H8B) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H8B) = &H1
            mvarData(&H63) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H63) = &H1
            mvarData(&H86) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H86) = &H2
            mvarData(&H84) = CCUseType.Controlled Or CCUseType.ReportBuf
            mvarVersion(&H84) = &H2
            mvarData(&H5E) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.ReportBuf
            mvarVersion(&H5E) = &H2
            mvarData(&H6B) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H6B) = &H1
            mvarData(&H79) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H79) = &H1
            mvarData(&H6F) = CCUseType.Controlled Or CCUseType.Supported Or CCUseType.Device Or CCUseType.ReportBuf
            mvarVersion(&H6F) = &H1
        End Sub
    End Class
    ''' <summary>
    ''' Runs Devices_94_EnableNotifications for one device on its own thread. The caller calls
    ''' Start, polls Running until it is False, then reads Result.
    ''' </summary>
    Friend Class clsSmallProcInterfaceReassign
        Private mvarZD As clsZWaveDevice = Nothing
        Private mvargZWave As clsZwave = Nothing
        Private ProcThread As Threading.Thread = Nothing
        Private mvarNameNode As String = ""
        Private mvarResult As Boolean = False
        ''' <summary>
        ''' Both arguments must be non-null or construction throws. The "name (Node n)" text is
        ''' built once here and used for the thread name and the error log.
        ''' </summary>
        Public Sub New(ByRef zd As clsZWaveDevice, ByRef gZW As clsZwave)
            If zd Is Nothing Then Throw New System.Exception("The Z-Wave device provided to the interface reassign object is null.")
            If gZW Is Nothing Then Throw New System.Exception("The Z-Wave management class object provided to the interface reassign object is null.")
            mvarNameNode = Util.DeviceName(zd) & " (Node " & zd.Node_ID.ToString & ")"
            mvarZD = zd
            mvargZWave = gZW
        End Sub
        ''' <summary>
        ''' True only while the worker thread exists and is alive; it is False both before Start and
        ''' after the work finishes.
        ''' </summary>
        Friend ReadOnly Property Running() As Boolean
            Get
                If ProcThread Is Nothing Then
                    Return False
                ElseIf Not ProcThread.IsAlive Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' False until TheProc completes without an exception, and also False while the work is
        ''' still running, so read it only after Running turns False.
        ''' </summary>
        Friend ReadOnly Property Result() As Boolean
            Get
                Return mvarResult
            End Get
        End Property
        ''' <summary>
        ''' Each call creates a new thread and replaces the previous reference. If creating or
        ''' starting the thread fails, the reference is cleared so Running reports False.
        ''' </summary>
        Friend Sub Start()
            Try
                ProcThread = New System.Threading.Thread(AddressOf TheProc)
                ProcThread.Name = "Node_Reassign_" & mvarNameNode
                ProcThread.Start()
            Catch ex As System.Exception
                ProcThread = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Any exception from the call is logged with the device text and leaves Result False.
        ''' </summary>
        Private Sub TheProc()
            Try
                mvargZWave.Devices_94_EnableNotifications(mvarZD, ZW_ConstantsEnums.SyncType.Asynchronous_Sync, True, Nothing)
                mvarResult = True
            Catch ex As System.Exception
                Util.LogError("Failed to re-assign controller interface for " & mvarNameNode & ": " & ex.Message, Nothing, "")
                mvarResult = False
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Serializable wrapper around a route record of at least 7 bytes. Byte 0 is read as the node
    ''' ID, bytes 2 to 5 as the route list, and the low three bits of byte 6 as the speed.
    ''' </summary>
    <Serializable()> Friend Class clsLast_Working_Route
        Private mvarData() As Byte = Nothing
        Private mvarDataSet As Boolean = False
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Nothing, or data shorter than 7 bytes, is ignored and any earlier record is kept.
        ''' Accepted data is stored as a reference to the caller's array.
        ''' </summary>
        Public Sub SetData(ByVal Data() As Byte)
            If Data Is Nothing Then Exit Sub
            If Data.Length < 7 Then Exit Sub
            mvarDataSet = True
            mvarData = Data
        End Sub
        ''' <summary>
        ''' Returns 0 (Nothing for a Byte) when no valid record is held.
        ''' </summary>
        Public ReadOnly Property NodeID() As Byte
            Get
                Try
                    If Not mvarDataSet Then Return Nothing
                    If mvarData Is Nothing Then Return Nothing
                    If mvarData.Length < 7 Then Return Nothing
                    Return mvarData(0)
                Catch ex As System.Exception
                    Return Nothing
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Speed of the route.  Refer to ZW_ConstantsEnums.LWR_Route_Speed
        ''' </summary>
        Public ReadOnly Property RouteSpeed() As ZW_ConstantsEnums.LWR_Route_Speed
            Get
                ' 255 is the marker returned before any record is accepted.
                If Not mvarDataSet Then Return CType(255, ZW_ConstantsEnums.LWR_Route_Speed)
                If mvarData Is Nothing Then Return CType(255, ZW_ConstantsEnums.LWR_Route_Speed)
                If mvarData.Length < 7 Then Return CType(255, ZW_ConstantsEnums.LWR_Route_Speed)
                ' Only bits 0 to 2 of byte 6 form the speed; for example, &H0B gives 3.
                Return CType(mvarData(6) And &H7, ZW_ConstantsEnums.LWR_Route_Speed)
            End Get
        End Property
        ''' <summary>
        ''' Returns bytes 2 to 5 up to and including the first zero, so a zero ends the list and is
        ''' part of it. Example: bytes 2 to 5 of {5, 9, 0, 0} give {5, 9, 0}, and four nonzero bytes
        ''' give all four.
        ''' </summary>
        Public ReadOnly Property RouteList() As Byte()
            Get
                If Not mvarDataSet Then Return Nothing
                If mvarData Is Nothing Then Return Nothing
                If mvarData.Length < 7 Then Return Nothing
                Dim lstOut As New List(Of Byte)
                For looper As Integer = 2 To 5
                    lstOut.Add(mvarData(looper))
                    If mvarData(looper) = 0 Then Exit For
                Next
                Return lstOut.ToArray
            End Get
        End Property
        ''' <summary>
        ''' True when byte 2, the first entry of the route list, is zero.
        ''' </summary>
        Public ReadOnly Property Direct() As Boolean
            Get
                If Not mvarDataSet Then Return False
                If mvarData Is Nothing Then Return False
                If mvarData.Length < 7 Then Return False
                If mvarData(2) = 0 Then Return True Else Return False
            End Get
        End Property
        ''' <summary>
        ''' Uses the same guards as the other properties: SetData must have accepted a record of at
        ''' least 7 bytes.
        ''' </summary>
        Public ReadOnly Property GotData() As Boolean
            Get
                If Not mvarDataSet Then Return False
                If mvarData Is Nothing Then Return False
                If mvarData.Length < 7 Then Return False
                Return True
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Carries a clsZwave and a ControllerFunction so that an optimization pass can be started from
    ''' a thread entry method.
    ''' </summary>
    Friend Class clsZWave_Optimize
        Private mvarRes As ControllerFunction = Nothing
        Private mvargZWave As clsZwave = Nothing
        ''' <summary>
        ''' Registered with Util.ManagedThreadAdd as it stands when an entry method starts, so the
        ''' caller must assign it to the running thread beforehand.
        ''' </summary>
        Public rthread As System.Threading.Thread
        ''' <summary>
        ''' The Full method passes mode 0 to Optimize_All_Nodes_Real, and NoARR passes mode 1; both
        ''' pass the same result object and True.
        ''' </summary>
        Friend Sub Optimize_All_Nodes_Full()
            Util.ManagedThreadAdd(rthread)
            mvargZWave.Optimize_All_Nodes_Real(0, mvarRes, True)
        End Sub
        Friend Sub Optimize_All_Nodes_NoARR()
            Util.ManagedThreadAdd(rthread)
            mvargZWave.Optimize_All_Nodes_Real(1, mvarRes, True)
        End Sub
        ''' <summary>
        ''' A null clsZwave throws; Res may be Nothing and is passed on unchanged.
        ''' </summary>
        Public Sub New(ByRef gZWave As clsZwave, ByRef Res As ControllerFunction)
            If gZWave Is Nothing Then Throw New Exception("New instances of the clsZWave_Optimize class are required to be passed a valid clsZWave object.")
            mvarRes = Res
            mvargZWave = gZWave
        End Sub
    End Class
End Namespace
