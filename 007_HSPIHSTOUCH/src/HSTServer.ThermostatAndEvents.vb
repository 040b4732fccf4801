' Handles thermostat commands from clients and turns HomeSeer callback events into pipe-delimited,
' vbStx-terminated messages for connected clients. ThermCommand_ThermostatCommand splits the
' command parameters into eight fields. It applies each supplied value to the matching thermostat
' child device through CAPI control, in a fixed order, and replies with either an error text or
' ReplySuccess. HSEventReal dispatches on the event type in parms(0). DEVICECHANGE messages from
' both the string and value branches go through the shared LastDeviceChangeData, so an immediate
' repeat of the same text is dropped. Both paths resolve devices with GetDeviceByRefLocal, which
' reads either the shared enumerator copy gDE or the dvCache dictionary.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Collections
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Web
Imports System.Drawing
Imports System.Drawing.Imaging
Imports HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
Imports System.Runtime.InteropServices

Partial Friend Class HSTServer


#Region "Event Support"
    ''' <summary>
    ''' Expects parms as ref|id|subid|heat setpoint|cool setpoint|mode|fan mode|hold type. Fields 3
    ''' to 7 are optional in effect: a field that yields a negative number, or throws while being
    ''' converted, skips its step. The steps run in that order and the first failure exits, so
    ''' settings applied before the failure stay applied. For example, if only field 3 yields 68 and
    ''' the rest yield -1, only the heat setpoint child is controlled.
    ''' </summary>
    Protected Sub ThermCommand_ThermostatCommand(ByVal Command_args As Command_Data, ByVal uselocal As Boolean)
        Try
            ' If the split throws, dataArray is left Nothing, and the sender is answered with
            ' NOSTAT instead of an error text.
            Command_args.dataArray = Strings.Split(Command_args.parms, "|")
        Catch ex As Exception
            Command_args.dataArray = Nothing
        End Try

        Try
            If Command_args.dataArray Is Nothing Then
                Command_args.sender.SendData(Command_args.id & "|" & "NOSTAT" + vbStx)
                Exit Sub
            End If

            ' Rejecting fewer than eight fields before any device is touched makes the fixed
            ' indexes 0 to 7 below valid; any extra fields are ignored.
            If Command_args.dataArray.Length < 8 Then
                hs.WriteLog("HSTouch Server Error", "(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters.")
                Command_args.sender.SendData(Command_args.id & "|" & "(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters." + vbStx)
                Exit Sub
            End If

            Command_args.sRet = ""

            Dim lID, lSubID As Integer
            Dim bSupportsStat As Boolean
            Dim bHoldVal As Integer
            Dim HoldVal As Integer
            Dim ThermostatRef As Integer
            Dim ThermR As DeviceClass

            lSubID = -1
            lID = -1

            ' CInt throws on a non-numeric field, which lands in the outer handler and produces
            ' reply (12) rather than (11).
            ThermostatRef = CInt(Command_args.dataArray(0))

            If ThermostatRef <= 0 Then
                hs.WriteLog("HSTouch Server Error", "(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.")
                Command_args.sender.SendData(Command_args.id & "|" & "(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." + vbStx)
                Exit Sub
            End If

            ' uselocal selects the lookup source: true scans the enumerator's local copy, false
            ' uses the dvCache dictionary.
            ThermR = GetDeviceByRefLocal(ThermostatRef, uselocal)
            If ThermR Is Nothing Then
                hs.WriteLog("HSTouch Server Error", "(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.")
                Command_args.sender.SendData(Command_args.id & "|" & "(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." + vbStx)
                Exit Sub
            End If

            lID = GetStringNumber(Command_args.dataArray(1))
            lSubID = GetStringNumber(Command_args.dataArray(2))

            ' Both ids must be 1 or more; this check runs before any device is changed, so a bad
            ' id aborts the whole command.
            If lID < 1 Or lSubID < 1 Then
                hs.WriteLog("HSTouch Server Error", "(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters.")
                Command_args.sender.SendData(Command_args.id & "|" & "(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters." + vbStx)
                Exit Sub
            End If

            bSupportsStat = True

            If bSupportsStat = False Then
                hs.WriteLog("HSTouch Server Error", "(5) ThermostatCommand failed SupportsStat at the specified IDs: " + lID.ToString + "/" + lSubID.ToString)
                Command_args.sender.SendData(Command_args.id & "|" & "(5) ThermostatCommand failed SupportsStat at the specified IDs: " + lID.ToString + "/" + lSubID.ToString + vbStx)
                Exit Sub
            End If

            Dim dSetPoint As Double
            Try
                dSetPoint = GetStringDouble(Command_args.dataArray(3))
            Catch ex As Exception
                dSetPoint = -1
            End Try

            If dSetPoint >= 0 Then
                Try
                    Dim d1 As DeviceClass
                    ' The heat setpoint is the Setpoint child with index 1; the cool setpoint
                    ' below uses index 2.
                    d1 = GetThermChildDevice(ThermR, eDeviceType_Thermostat.Setpoint, 1, uselocal)
                    ' A missing child device is not a failure; the step is skipped silently and
                    ' processing continues.
                    If d1 IsNot Nothing Then
                        ' The control is addressed by the child's ref with ControlValue set to the
                        ' requested value; any handler response other than All_Success counts as
                        ' failure.
                        Dim c As New CAPI.CAPIControl(d1.Ref(Nothing))
                        c.ControlValue = dSetPoint
                        If hs.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                            ' bHoldVal starts at 0 as an Integer default and serves as the failure
                            ' flag for all five steps; each step exits as soon as it is set, so a
                            ' nonzero value is always caused by the current step.
                            bHoldVal = -1
                        End If
                    End If
                Catch ex As Exception
                    bHoldVal = -1
                End Try
                If bHoldVal <> 0 Then
                    hs.WriteLog("HSTouch Server Error", "(7) ThermostatCommand setting the heat setpoint failed.")
                    Command_args.sender.SendData(Command_args.id & "|" & "(7) ThermostatCommand setting the heat setpoint failed." + vbStx)
                    Exit Sub
                End If

            End If

            Dim dCSetPoint As Double
            Try
                dCSetPoint = GetStringDouble(Command_args.dataArray(4))
            Catch ex As Exception
                dCSetPoint = -1
            End Try

            If dCSetPoint >= 0 Then
                Try

                    Dim d2 As DeviceClass
                    d2 = GetThermChildDevice(ThermR, eDeviceType_Thermostat.Setpoint, 2, uselocal)
                    If d2 IsNot Nothing Then
                        Dim c As New CAPI.CAPIControl(d2.Ref(Nothing))
                        c.ControlValue = dCSetPoint
                        If hs.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                            bHoldVal = -1
                        End If


                    End If
                Catch ex As Exception
                    bHoldVal = -1
                End Try
                If bHoldVal <> 0 Then
                    hs.WriteLog("HSTouch Server Error", "(8) ThermostatCommand setting the cool setpoint failed.")
                    Command_args.sender.SendData(Command_args.id & "|" & "(8) ThermostatCommand setting the cool setpoint failed." + vbStx)
                    Exit Sub
                End If

            End If

            Try
                HoldVal = GetStringNumber(Command_args.dataArray(5))
            Catch ex As Exception
                HoldVal = -1
            End Try
            If HoldVal >= 0 Then
                Try

                    Dim d As DeviceClass
                    ' The mode child is looked up with index -1, unlike the numbered setpoint
                    ' children.
                    d = GetThermChildDevice(ThermR, eDeviceType_Thermostat.Mode_Set, -1, uselocal)
                    If d IsNot Nothing Then
                        Dim c As New CAPI.CAPIControl(d.Ref(Nothing))

                        c.ControlValue = HoldVal
                        If hs.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                            bHoldVal = -1
                        End If
                    End If
                Catch ex As Exception
                    bHoldVal = -1
                End Try
                If bHoldVal <> 0 Then
                    hs.WriteLog("HSTouch Server Error", "(9) ThermostatCommand setting the mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|" & "(9) ThermostatCommand setting the mode failed." + vbStx)
                    Exit Sub
                End If

            End If

            Dim FanMode As Integer

            Try
                FanMode = GetStringNumber(Command_args.dataArray(6))
            Catch ex As Exception
                FanMode = -1
            End Try

            If FanMode >= 0 Then
                Try
                    Dim d As DeviceClass
                    ' The fan mode value goes to the Fan_Mode_Set child, again found with index
                    ' -1.
                    d = GetThermChildDevice(ThermR, eDeviceType_Thermostat.Fan_Mode_Set, -1, uselocal)
                    If d IsNot Nothing Then
                        Dim c As New CAPI.CAPIControl(d.Ref(Nothing))
                        c.ControlValue = FanMode
                        If hs.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                            bHoldVal = -1
                        End If
                    End If
                Catch ex As Exception
                    bHoldVal = -1
                End Try

                If bHoldVal <> 0 Then
                    hs.WriteLog("HSTouch Server Error", "(10) ThermostatCommand setting the fan mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|" & "(10) ThermostatCommand setting the fan mode failed." + vbStx)
                    Exit Sub
                End If

            End If

            Dim holdtype As Integer
            Try
                holdtype = GetStringNumber(Command_args.dataArray(7))
            Catch ex As Exception
                holdtype = -1
            End Try
            If holdtype >= 0 Then
                Try
                    Dim d As DeviceClass
                    ' The hold type value is sent to the Setback child.
                    d = GetThermChildDevice(ThermR, eDeviceType_Thermostat.Setback, -1, uselocal)
                    If d IsNot Nothing Then
                        Dim c As New CAPI.CAPIControl(d.Ref(Nothing))
                        c.ControlValue = holdtype
                        If hs.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                            bHoldVal = -1
                        End If
                    End If
                Catch ex As Exception
                    bHoldVal = -1
                End Try
                If bHoldVal <> 0 Then
                    hs.WriteLog("HSTouch Server Error", "(11) ThermostatCommand setting the hold mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|" & "(11) ThermostatCommand setting the hold mode failed." + vbStx)
                    Exit Sub
                End If

            End If

        Catch ex As Exception
            ' Exceptions not caught by the inner handlers, such as a failed CInt on field 0, are
            ' logged with their message, while the client only receives a pointer to the HomeSeer
            ' log.
            hs.WriteLog("HSTouch Server Error", "(12) ThermostatCommand failed - unhandled exception: " + ex.Message)
            Command_args.sender.SendData(Command_args.id & "|" & "(12) ThermostatCommand failed - see the HomeSeer log for more information." + vbStx)
            Exit Sub
        End Try

        'Command Successful.
        ReplySuccess(Command_args)
    End Sub
#End Region
#Region "web image handling"

    ''' <summary>
    ''' Plain data holder for a speech request: text, target file name, voice, format and a done
    ''' flag. It has no behaviour of its own.
    ''' </summary>
    Public Class speak_entry
        Public speak_text As String = ""
        Public filename As String = ""
        Public voice As String = ""
        Public format As Integer
        Public done As Boolean
    End Class

    ''' <summary>
    ''' Wraps a WebClient asynchronous download. busy is set when a download starts and cleared on
    ''' completion or when the start fails, so a caller can poll busy and then read data.
    ''' </summary>
    Private Class MyWebDownloadFile

        Public data() As Byte = Nothing
        Public busy As Boolean = False
        Private WithEvents wc As New WebClient
        Public Sub Cancel()
            ' After CancelAsync the completion event still fires. Reading e.Result then throws, so
            ' data keeps its previous value and busy is cleared.
            wc.CancelAsync()
        End Sub
        Public Sub DownloadData(ByVal url As String)


            Try
                busy = True
                Dim u As Uri

                Dim ls As String = url

                Dim i As Integer
                Dim lauth As Boolean

                Dim ltemp, luser, lpw As String
                luser = ""
                lpw = ""
                ltemp = ""
                ' The search for HTTP is case-insensitive and matches anywhere in the string, so
                ' an https address is also left without a prefix.
                If InStr(UCase(ls), "HTTP") = 0 Then
                    ls = "HTTP://" & ls
                End If
                i = InStr(ls, "//")
                ltemp = Mid(ls, i + 2)
                i = InStr(ltemp, "@")
                If i = 0 Then
                    lauth = False
                Else
                    lauth = True
                    ltemp = Mid(ltemp, 1, i - 1)
                    luser = MidString(ltemp, 1, ":")
                    lpw = MidString(ltemp, 2, ":")
                    i = InStr(ls, "@")
                    ' Left up to InStr of "//" plus 1 keeps the scheme through both slashes, and
                    ' everything after the first @ is appended.
                    ls = Left(ls, InStr(ls, "//") + 1) & Mid(ls, i + 1)
                End If

                If lauth Then
                    ' Credentials are attached only when an @ was found; otherwise the WebClient
                    ' keeps whatever credentials it already had.
                    wc.Credentials = New NetworkCredential(luser, lpw, "")
                End If
                u = New Uri(ls)
                wc.Headers.Add(HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                ' DownloadDataAsync returns immediately and the result arrives in
                ' DownloadCompleted. An invalid address makes the Uri constructor throw first,
                ' which clears busy and leaves data unchanged.
                wc.DownloadDataAsync(u)
            Catch ex As Exception
                busy = False
            End Try

        End Sub
        Public Sub New()
            ' The completion handler is attached once per instance, in the constructor, so every
            ' download started through this WebClient reports to DownloadCompleted.
            AddHandler wc.DownloadDataCompleted, AddressOf DownloadCompleted
        End Sub
        Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
            'file has been downloaded
            Try
                ' e.Result throws when the download failed or was cancelled. In that case the
                ' catch still clears busy but leaves data as it was.
                Me.data = e.Result
                busy = False
            Catch ex As Exception
                busy = False
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Plain data holder pairing hex-encoded image data with an address, a URL and a timestamp.
    ''' </summary>
    Private Class image_item
        Public image_hex_data As String
        Public ip As String
        Public url As String
        Public timer As DateTime
        Public Sub New()

        End Sub
    End Class

#End Region
#Region "Home Device Control/Status async events"

    Public Sub HSEventReal(ByRef parms() As Object)
        Dim ttpl As String
        Dim NewValue As Double
        Dim lref As Integer
        Dim e1 As Integer
        Dim nvalue As Integer
        Dim sretdata As String
        Dim si As Object

        ' parms(0) carries the event type; the meaning of the remaining slots depends on the case,
        ' as read below. STATUS_CHANGE, X10 and SPEAKER_CONNECT are accepted and ignored.
        Select Case CInt(parms(0))

            Case HomeSeerAPI.Enums.HSEvent.STATUS_CHANGE

            Case HomeSeerAPI.Enums.HSEvent.X10

            Case HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE
                Try
                    ' parms(1) is normalized to "1" for an event change and "0" otherwise. Null
                    ' becomes "0", and an enum whose name contains "event" becomes "1", so Val
                    ' below always sees a numeric string for those inputs.
                    If parms(1) Is Nothing Then parms(1) = "0"
                    If TypeOf parms(1) Is [Enum] Then
                        If parms(1).ToString.ToLower.Contains("event") Then
                            parms(1) = "1"
                        Else
                            parms(1) = "0"
                        End If
                    End If

                    e1 = CInt(Val(parms(1).ToString.Trim))
                    If e1 = 1 Then
                        'Changed Event
                        nvalue = CInt(Val(parms(3).ToString.Trim))
                        HST_Server.SendToDesignerClients("EVENTCONFIGCHANGE|" & nvalue.ToString + vbStx)
                        Exit Sub
                    End If

                    'Changed Device
                    nvalue = CInt(Val(parms(3).ToString.Trim))
                    HST_Server.SendToDesignerClients("DEVICECONFIGCHANGE|" & nvalue.ToString + vbStx)

                    ' UpdateDevices is set only for device changes, because the event branch exits
                    ' before reaching it.
                    UpdateDevices = True

                Catch ex As Exception
                    hs.WriteLog("HSTouch Server Warning", "Exception on Config Change callback: " & ex.Message)
                End Try

            Case HomeSeerAPI.Enums.HSEvent.STRING_CHANGE
                If gDebug = True Then
                    WriteDebug("String change event for " & CStr(parms(1)) & " to string:" & CStr(parms(2)))
                End If
                Try

                    Dim StringToSend As String

                    Try
                        ' For string changes the device ref comes from parms(3); a non-numeric or
                        ' missing value gives -1, and the branch sends nothing.
                        lref = CInt(parms(3))
                    Catch
                        lref = -1
                    End Try


                    If lref > 0 Then
                        e1 = 0
                        ' Unlike the value-change branch, the value here is read back from
                        ' HomeSeer rather than taken from the event parameters.
                        nvalue = hs.DeviceValue(lref)
                        If gDebug = True Then
                            WriteDebug("String change event, value is: " & nvalue.ToString)
                        End If
                        ttpl = ""
                        si = Nothing
                        Try
                            si = hs.CAPIGetStatus(lref)
                            ttpl = HttpUtility.HtmlDecode(si.Status)
                        Catch ex As Exception
                            ' If the status lookup fails, si stays Nothing, the late-bound
                            ' si.ImageFile below throws, and the outer handler logs a warning
                            ' instead of sending a message.
                            si = Nothing
                        End Try
                        ' Message format is DEVICECHANGE|ref|0|value|image file|HTML-decoded
                        ' status text, terminated by vbStx.
                        StringToSend = "DEVICECHANGE|" & lref.ToString & "|" & e1 & "|" & nvalue & "|" & si.ImageFile & "|" & ttpl & vbStx

                        ' Only the single last message is remembered, and it is shared with the
                        ' value-change branch. An identical back-to-back message is dropped, but
                        ' two alternating messages are both sent every time.
                        If StringToSend <> LastDeviceChangeData Then
                            LastDeviceChangeData = StringToSend
                            HST_Server.SendToClients(StringToSend)
                        End If
                    End If

                Catch ex As Exception
                    hs.WriteLog("HSTouch Server Warning", "Exception on String Change callback: " & ex.Message)
                End Try

            Case HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT

            Case HomeSeerAPI.Enums.HSEvent.CALLER_ID
                Try
                    ' Slots parms(1) to parms(6) are joined into six pipe-separated fields; a
                    ' shorter array throws and is logged as a CID warning.
                    Dim s1(5) As String
                    Dim j As Integer
                    For j = 0 To 5
                        s1(j) = parms(j + 1)
                    Next

                    Dim StringToSend As String
                    StringToSend = Join(s1, "|")
                    HST_Server.SendToClients("CALLERIDINFO|" & StringToSend + vbStx)
                Catch ex As Exception
                    hs.WriteLog("HSTouch Server Warning", "Exception on CID callback: " & ex.Message)
                End Try

            Case HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE ' CALLED WHEN ANY DEVICE VALUE IS CHANGED

                If gDebug = True Then
                    WriteDebug("Value change ref:" & parms(4) & " Address:" & parms(1) & " NewVal: " & CStr(parms(2)) & "OldVal: " & CStr(parms(3)))
                End If


                Dim DV As DeviceClass
                Dim cstat As CAPI.CAPIStatus
                Try
                    ' For value changes the ref is parms(4) and the new value is parms(2). Old
                    ' value parms(3) appears only in the debug line.
                    lref = CInt(parms(4))

                    If lref > 0 Then
                        ' The device is looked up in the enumerator's local copy. If it is not
                        ' there, DV is Nothing and the thermostat check throws after the message
                        ' has already been sent, so only a warning is logged.
                        DV = GetDeviceByRefLocal(lref, True)
                        e1 = 0
                        'Changed Value
                        NewValue = Convert.ToDouble(parms(2))
                        ttpl = ""
                        cstat = Nothing
                        Try
                            cstat = hs.CAPIGetStatus(lref)
                            ttpl = HttpUtility.HtmlDecode(cstat.Status)
                        Catch ex As Exception
                            cstat = Nothing
                        End Try


                        ' NewValue is concatenated with the default Double to string conversion,
                        ' so the text in the message follows the current culture's number format.
                        sretdata = "DEVICECHANGE|" & lref.ToString & "|" & e1 & "|" & NewValue & "|" & cstat.ImageFile & "|" & ttpl + vbStx

                        If sretdata <> LastDeviceChangeData Then
                            LastDeviceChangeData = sretdata
                            HST_Server.SendToClients(sretdata)
                        End If
                        ' Thermostat-API devices additionally trigger ThermostatChanged after the
                        ' DEVICECHANGE message is sent.
                        If DV.DeviceType_Get(Nothing).Device_API = eDeviceAPI.Thermostat Then
                            'Just call the thermstate setup code

                            Main.plugin.ThermostatChanged()

                        End If


                    End If
                Catch ex As Exception
                    hs.WriteLog("HSTouch Server Warning", "Exception on Value Change callback: " & ex.Message)
                End Try

            Case HomeSeerAPI.Enums.HSEvent.GENERIC
                ' Each parameter is listed as (index)value, with (null) for empty slots, and
                ' written with WriteDebug without checking gDebug.
                Dim sdebug As String = "GENERIC: "
                For j As Integer = 0 To UBound(parms)
                    If sdebug <> "GENERIC: " Then sdebug = sdebug & ", "
                    If parms(j) Is Nothing Then
                        sdebug = sdebug & "(" & j.ToString & ")(null)"
                    Else
                        sdebug = sdebug & "(" & j.ToString & ")" & parms(j).ToString
                    End If
                Next
                WriteDebug(sdebug)
                If parms.Length >= 4 Then
                    Try
                        ' The music plugin list is loaded lazily on the first GENERIC event that
                        ' finds it empty; any failure there is ignored.
                        If MusicAPIs.Count < 1 Then
                            Get_Music_Plugs()
                        End If
                    Catch

                    End Try
                    ' parms(3) must be numeric and at least 1 to be treated as a plugin ref, and
                    ' parms(2) supplies the instance id; a blank id ends processing.
                    If IsNumeric(parms(3)) Then


                        Dim pref As Integer
                        Try
                            pref = CInt(Val(parms(3).ToString))
                        Catch
                            pref = -1
                        End Try
                        Dim sid As String = ""
                        Try
                            sid = parms(2).ToString
                        Catch
                            sid = ""
                        End Try
                        If sid Is Nothing Then Exit Sub
                        If sid.Trim = "" Then Exit Sub

                        If pref >= 1 Then
                            Dim pAPI As clsMusicAPIHold = GetMusicAPIFromPlug(pref, sid)
                            If pAPI Is Nothing Then
                                WriteDebug("Music API was NOT found for " & parms(3).ToString & "/" & parms(2).ToString)
                            Else
                                WriteDebug("Music API was found for the previous GENERIC event.")
                                Dim event_type_str As String = parms(1).ToString
                                Dim enum_type As player_status_change
                                Try
                                    ' parms(1) must name a player_status_change member exactly,
                                    ' since Enum.Parse with these arguments is case-sensitive; an
                                    ' unknown name ends processing without logging.
                                    enum_type = [Enum].Parse(GetType(player_status_change), event_type_str)
                                Catch ex As Exception
                                    Exit Sub
                                End Try
                                pAPI.SomethingChanged(enum_type)
                            End If

                        End If


                    End If
                End If
        End Select

    End Sub


    ''' <summary>
    ''' Returns the device with the given ref, or Nothing. With uselocal it scans gDE.LocalCopy
    ''' linearly; the enumerator is fetched once, on first use, and reused on later calls. Otherwise
    ''' it consults dvCache, fills it from hs.GetDeviceByRef on a miss, and never removes entries
    ''' here, so later calls return the same cached object.
    ''' </summary>
    Private Function GetDeviceByRefLocal(ByVal ref As Integer, ByVal uselocal As Boolean) As DeviceClass
        Dim chkdevice As DeviceClass

        If uselocal Then
            If gDE Is Nothing Then
                gDE = hs.GetDeviceEnumerator
            End If
            If gDE IsNot Nothing Then
                For Each chkdevice In gDE.LocalCopy
                    If chkdevice.Ref(Nothing) = ref Then
                        Return chkdevice
                    End If
                Next
            Else
                Return Nothing
            End If
        Else
            If dvCache.ContainsKey(ref) Then
                Return DirectCast(dvCache.Item(ref), DeviceClass)
            Else
                chkdevice = DirectCast(hs.GetDeviceByRef(ref), DeviceClass)
                If chkdevice IsNot Nothing Then
                    Try
                        ' A failed Add, such as a duplicate key, is ignored and the fetched device
                        ' is still returned.
                        dvCache.Add(chkdevice.Ref(Nothing), chkdevice)
                    Catch ex As Exception

                    End Try
                    Return chkdevice
                End If
            End If
        End If
        Return Nothing
    End Function

#End Region

End Class
