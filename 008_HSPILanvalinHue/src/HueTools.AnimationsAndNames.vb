' Takes a snapshot of the current light states as a stored scene, starts and stops animation
' threads, and works out a time-stretch factor so an animation ends near a chosen clock time. It
' also converts brightness to and from percentages, checks light capabilities by type string, and
' rewrites scene or animation names inside saved plug-in actions. Further helpers send touchlink
' requests to a bridge, escape names for control use, label button event codes, rebuild the trace
' listeners, and run a periodic status tick. Lights, bridges and animations all come from the
' shared LanvalinProperties tables. Animations are controlled only through their Running, StopRun
' and BaseLineTime members, so the thread running Execute must check StopRun itself.
Option Explicit On

Imports System.Threading
Imports System.IO
Imports System.Diagnostics

Imports System.Security.Cryptography
Imports System.Globalization
Imports HSPI_LanvalinHue.LanvalinStructures
Imports Hue
Imports HSPI_LanvalinHue.hueDataset
Imports System.Timers
Imports System.Math

Partial Module HueTools

    Private be As Boolean

#Region "Scenes related"

    ''' <summary>
    ''' Builds one Scene from every light that is on and reachable. Lights whose captured state
    ''' matches go into a single SceneDetail, so each detail holds one state plus the IDs of all
    ''' lights in that state. The scene is written through UpdateSceneDB only when at least one
    ''' light was captured. The result tells whether anything was captured, and an exception is
    ''' logged and returns the flag as it stood.
    ''' </summary>
    Friend Function SceneSnapshot(Optional ByVal GrpName As String = "??") As Boolean
        Dim NewScene As New Scene
        Dim SmallScene As New SceneDetail
        Dim NewSmallSet As New classes.hsCollection
        Dim newStateSet As New StateSet
        Dim AnySceneAdded As Boolean = False
        Dim SceneAdded As Boolean = False
        Dim number As Integer = 1
        Dim lightKey As IDKey = Nothing

        Try
            NewScene.Group = GrpName
            NewScene.Version = 3
            ' Picks a free name: "Snapshot" if that is unused, otherwise the first free
            ' "Snapshot.N" counting from 1. For example, if "Snapshot" and "Snapshot.1" already
            ' exist, the new scene is named "Snapshot.2".
            If Not MyScenes.GetScene("Snapshot") Is Nothing Then
                Do While Not MyScenes.GetScene("Snapshot." & number) Is Nothing
                    number += 1
                Loop
                NewScene.Name = "Snapshot." & number
            Else
                NewScene.Name = "Snapshot"
            End If
            ' The counter is reused from here on as the key ("1", "2", ...) of each new
            ' SceneDetail in SceneSet.
            number = 1

            For Each srow As HueDataSet.MyLightsTableRow In LanvalinProperties.MyLightsTable.Rows
                SceneAdded = False

                ' Lights that are off or unreachable are left out of the snapshot entirely, not
                ' stored as off.
                If srow.state.on And srow.state.reachable Then
                    newStateSet = New StateSet With {.bri = srow.state.bri}

                    ' Brightness is always kept, and the colour field kept depends on type and
                    ' colormode. Hue/sat types keep hue and sat in "hs" mode, both xy coordinates
                    ' in "xy" mode, and ct in any other mode. CT-only types keep ct, and all other
                    ' types keep brightness only.
                    If HueTools.HueSatEnabled(srow.Type) Then
                        If srow.state.colormode = "hs" Then
                            newStateSet.hue = srow.state.hue
                            newStateSet.sat = srow.state.sat
                        ElseIf srow.state.colormode = "xy" Then
                            newStateSet.xy = New List(Of Double) From {srow.state.xy(0), srow.state.xy(1)}
                        Else
                            newStateSet.Ct = srow.state.ct
                        End If
                    ElseIf HueTools.CTEnabled(srow.Type) Then
                        newStateSet.Ct = srow.state.ct
                    End If

                    ' The first captured light has nothing to match, so it always creates a new
                    ' detail in the branch below.
                    If AnySceneAdded Then
                        NewSmallSet = New classes.hsCollection
                        ' Looks for an existing detail with equal brightness and, by type, equal
                        ' colour. Hue/sat types must match hue and sat, plus ct and both xy values
                        ' when the type is also CT-capable. CT-only types must match ct, and other
                        ' types need brightness alone. On the first match the light's ID is added
                        ' and the search stops.
                        For Each key As String In NewScene.SceneSet.Keys
                            SmallScene = CType(NewScene.SceneSet(key), SceneDetail)
                            If SmallScene.StateSet.bri = newStateSet.bri Then
                                If HueSatEnabled(srow.Type) Then
                                    If SmallScene.StateSet.hue = newStateSet.hue Then
                                        If SmallScene.StateSet.sat = newStateSet.sat Then
                                            If CTEnabled(srow.Type) Then
                                                If SmallScene.StateSet.Ct = newStateSet.Ct Then
                                                    If (SmallScene.StateSet.xy(0) = newStateSet.xy(0)) And (SmallScene.StateSet.xy(1) = newStateSet.xy(1)) Then
                                                        SmallScene.IDSet.Add(GetIDKey(srow))
                                                        NewSmallSet.Add(SmallScene, key)
                                                        SceneAdded = True
                                                        Exit For
                                                    End If
                                                End If
                                            Else
                                                SmallScene.IDSet.Add(GetIDKey(srow))
                                                NewSmallSet.Add(SmallScene, key)
                                                SceneAdded = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                ElseIf CTEnabled(srow.Type) Then
                                    If SmallScene.StateSet.Ct = newStateSet.Ct Then
                                        SmallScene.IDSet.Add(GetIDKey(srow))
                                        NewSmallSet.Add(SmallScene, key)
                                        SceneAdded = True
                                        Exit For
                                    End If
                                Else
                                    SmallScene.IDSet.Add(GetIDKey(srow))
                                    NewSmallSet.Add(SmallScene, key)
                                    SceneAdded = True
                                    Exit For
                                End If
                            End If
                        Next

                        ' The matched detail is written back to SceneSet under its own key only
                        ' after the enumeration of SceneSet.Keys has finished, so the collection
                        ' is not changed while it is being enumerated.
                        If SceneAdded Then
                            For Each key As String In NewSmallSet.Keys
                                NewScene.SceneSet.Add(NewSmallSet.Item(key), key)
                            Next
                            NewSmallSet.Clear()
                        End If
                    End If
                    ' With no matching detail, the light gets its own detail marked as a light
                    ' action using the CIE colour method, keyed by the running counter.
                    If (Not SceneAdded) Then
                        SmallScene = New SceneDetail
                        SmallScene.StateSet = newStateSet
                        SmallScene.IDSet.Add(GetIDKey(srow))
                        SmallScene.LightAction = True
                        SmallScene.ColourMethod = ColorMethod.CieColorSpace

                        NewScene.SceneSet.Add(SmallScene, CStr(number))
                        If Not AnySceneAdded Then AnySceneAdded = True
                        number += 1
                    End If
                End If
            Next

            If AnySceneAdded Then
                SQLiteFunctions.UpdateSceneDB(NewScene, "", False)
            End If
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try
        Return AnySceneAdded
    End Function

    ''' <summary>
    ''' Runs the animation's Execute on a new thread and returns at once. The caller does not wait,
    ''' and the only way to end the run from here is the StopRun flag set by StopAnimations.
    ''' </summary>
    Public Sub ExecuteAnimation(Animation As Animation)
        Dim t As Thread = New Thread(New ThreadStart(AddressOf Animation.Execute))
        t.Start()

    End Sub


    ''' <summary>
    ''' Raises StopRun on running animations only. With All set, every running animation gets the
    ''' flag. Otherwise, animations whose ContinueAtOtherCommand is set keep going. The flag takes
    ''' effect only when the animation's own loop checks it.
    ''' </summary>
    Public Sub StopAnimations(Optional ByVal All As Boolean = False)
        For Each Animation As String In LanvalinProperties.Animations.Keys
            If LanvalinProperties.Animations(Animation).Running Then
                If All Then
                    LanvalinProperties.Animations(Animation).StopRun = True
                Else
                    If Not LanvalinProperties.Animations(Animation).ContinueAtOtherCommand Then
                        LanvalinProperties.Animations(Animation).StopRun = True
                    End If
                End If

            End If
        Next


    End Sub

    ''' <summary>
    ''' Sets BaseLineTime so that the animation's total wait units, stretched by it, span from now
    ''' until EndTime. EndTime is "SUNSET" or "SUNRISE" in any letter case, taken from hs, or else a
    ''' clock time. The result is milliseconds divided by the summed Waittime units of the sequence
    ''' and its loops.
    ''' </summary>
    Friend Sub SetAnimationBaseLineTime(ByVal AnimationKey As String, ByVal EndTime As String)
        'gets the endtime. 
        Dim numberOfMillisecs As Integer
        Dim st As TimeSpan 'start time
        Dim et As TimeSpan 'endtime
        ' Start is the current time of day to the second, with the date dropped, so it compares
        ' directly with the end time below.
        st = New TimeSpan(Now.Hour, Now.Minute, Now.Second)
        'for now it does not matter when the endtime is done before starttime, the animation just goes on as planned. the endtime is used as a guideline to calculate a stretch factor

        If EndTime.ToUpper = "SUNSET" Then
            et = New TimeSpan(hs.SunsetDt.Hour, hs.SunsetDt.Minute, hs.SunsetDt.Second)
        ElseIf EndTime.ToUpper = "SUNRISE" Then
            et = New TimeSpan(hs.SunriseDt.Hour, hs.SunriseDt.Minute, hs.SunriseDt.Second)
            Log("start:" & st.ToString & " end:" & et.ToString, LogLevel.Normal)
        Else
            ' The end-time format follows whether the current culture's short time pattern uses a
            ' 24-hour "H". For example, "21:30" is read as H:mm and "9:30 PM" as h:mm tt, both
            ' parsed with the invariant culture. ParseExact throws a FormatException if the text
            ' does not fit, and nothing here catches it.
            If InStr(System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat().ShortTimePattern, "H") > 0 Then
                et = Date.ParseExact(EndTime, "H:mm", System.Globalization.CultureInfo.InvariantCulture).TimeOfDay
            Else
                et = Date.ParseExact(EndTime, "h:mm tt", System.Globalization.CultureInfo.InvariantCulture).TimeOfDay
            End If
        End If
        ' These two Date values exist only to print the start and end times in the log line below.
        Dim sta As Date = CDate(st.ToString)
        Dim ed As Date = CDate(et.ToString)
        Log("Animation stretch start:" & sta.ToShortTimeString & " to end:" & ed.ToShortTimeString, LogLevel.Normal)

        ' An end time later today gives a plain difference. An earlier end time is treated as
        ' tomorrow by moving the start back 24 hours. For example, now 22:00 and end 06:00 gives
        ' 06:00 − (−02:00) = 8 h = 28,800,000 ms. Equal times leave the value at 0 and take the
        ' warning branch.
        If st.TotalSeconds < et.TotalSeconds Then
            st = et - st
            numberOfMillisecs = CInt(st.TotalMilliseconds)
        ElseIf st.TotalSeconds > et.TotalSeconds Then
            st = st.Subtract(TimeSpan.FromHours(24))
            st = et - st
            numberOfMillisecs = CInt(st.TotalMilliseconds)
        End If
        If numberOfMillisecs > 0 Then

            ' Each sequence item's Waittime is counted once, then each loop adds the Waittimes
            ' from StartSequenceItem to EndSequenceItem, repeated NumberOfLoops times. For
            ' example, waits 1, 2, 3 give 6, and a loop over items 2–3 run twice adds 10, for 16
            ' units. With 28,800,000 ms that is a baseline of 1,800,000.
            Dim timeInSeq As Integer = 0
            For Each key As Integer In LanvalinProperties.Animations(AnimationKey).Sequence.Keys
                timeInSeq += LanvalinProperties.Animations(AnimationKey).Sequence(key).Waittime
            Next
            'add the time that is spend in looping
            For Each key As Integer In LanvalinProperties.Animations(AnimationKey).AnimationLoop.Keys
                Dim numberOfLoops As Integer = LanvalinProperties.Animations(AnimationKey).AnimationLoop(key).NumberOfLoops
                Dim startLoopIndex As Integer = LanvalinProperties.Animations(AnimationKey).AnimationLoop(key).StartSequenceItem
                Dim endLoopIndex As Integer = LanvalinProperties.Animations(AnimationKey).AnimationLoop(key).EndSequenceItem

                For i = 1 To numberOfLoops
                    For j = startLoopIndex To endLoopIndex
                        timeInSeq += LanvalinProperties.Animations(AnimationKey).Sequence(j).Waittime
                    Next
                Next
            Next
            ' CInt rounds the quotient to the nearest integer, with halves going to the even
            ' number.
            LanvalinProperties.Animations(AnimationKey).BaseLineTime = CInt(numberOfMillisecs / timeInSeq)
            Log("Waiting time will be " & numberOfMillisecs & " milliseconds, Baseline time is " & LanvalinProperties.Animations(AnimationKey).BaseLineTime, LogLevel.Debug)
        Else
            Log("Event action: No correct endtime found; command not executed. Please check events. Calculated baselineTime would be " & numberOfMillisecs, LogLevel.Warning)
            ' If no positive span could be found, a fixed 10-second baseline is stored so the
            ' animation still has a usable unit time.
            LanvalinProperties.Animations(AnimationKey).BaseLineTime = 10000 '10 seconds
        End If
    End Sub
#End Region

#Region "Percentage functions"
    ''' <summary>
    ''' Maps a 0–100 percentage onto the 0–254 brightness scale. For example, 50 becomes 127 and 33
    ''' becomes 83.82, which rounds to 84. Math.Round's default sends .5 cases to the even integer.
    ''' </summary>
    Public Function FromPercentage(ByVal devValue As Double) As Integer
        Return CInt(Round(devValue / 100 * 254, 0))
    End Function
    ''' <summary>
    ''' The reverse mapping from 0–254 to percent. For example, 127 becomes 50 and 1 becomes 0.39,
    ''' which rounds to 0.
    ''' </summary>
    Public Function ToPercentage(ByVal devValue As Double) As Integer
        Return CInt(Round(devValue / 254 * 100, 0))
    End Function
#End Region

#Region "Capabilities"
    ''' <summary>
    ''' Capabilities are decided by exact, case-sensitive type strings. "Extended color light"
    ''' passes all three checks, "Color light" passes hue/sat and xy only, and "Color temperature
    ''' light" passes CT only. SceneSnapshot uses these to choose which fields to capture and
    ''' compare.
    ''' </summary>
    Public Function CTEnabled(type As String) As Boolean
        If type = "Color temperature light" Then Return True
        If type = "Extended color light" Then Return True
        Return False
    End Function

    Public Function HueSatEnabled(type As String) As Boolean
        If type = "Color light" Then Return True
        If type = "Extended color light" Then Return True
        Return False
    End Function

    Public Function XYEnabled(type As String) As Boolean
        If type = "Color light" Then Return True
        If type = "Extended color light" Then Return True
        Return False
    End Function

#End Region

#Region "Conversions"

    
    ''' <summary>
    ''' Fetches every action registered for "LanvalinHue" and deserialises each DataIn into a
    ''' key/value action. It rebuilds a copy in which entries whose key contains "Scene" (or
    ''' "Animation" when ActionScene is False) and whose value equals oldName now hold Newname. Only
    ''' actions with at least one such change are serialised back and sent through UpdatePlugAction.
    ''' </summary>
    Friend Sub RenameActions(ByVal ActionScene As Boolean, ByVal oldName As String, ByVal Newname As String)
        'looks for all the actions and changes the scenename for the new scene name
        Dim Allactions() As IPlugInAPI.strTrigActInfo

        Dim tAction As New classes.action
        Dim typeString As String
        Dim noErrShow As Boolean = False

        Dim SingleAction As New classes.action

        Allactions = callback.GetActions("LanvalinHue")

        If TrSwitchAll.TraceVerbose Then Log(" starting", LogLevel.Verbose)

        For Each ati As IPlugInAPI.strTrigActInfo In Allactions
            tAction = New classes.action
            SingleAction = New classes.action
            noErrShow = False

            ' An action with no DataIn stays empty, so it has no entries to match and is never
            ' written back.
            If ati.DataIn IsNot Nothing Then DeSerializeObject(ati.DataIn, tAction)

            If ActionScene Then
                typeString = "Scene"
            Else
                typeString = "Animation"
            End If

            If TrSwitchAll.TraceVerbose Then Log(" Actinfo UID " & ati.UID, LogLevel.Verbose)

            SingleAction = New classes.action
            For Each item As String In tAction.Keys
                ' The key test is a case-sensitive substring search and the value must equal
                ' oldName exactly. For example, key "Scene2" with value "Evening" is renamed when
                ' oldName is "Evening", while a key without the word "Scene" is copied unchanged.
                If item.IndexOf(typeString) <> -1 AndAlso tAction.Item(item) = oldName Then
                    SingleAction.Add(Newname, item)
                    SingleAction.Item(item) = Newname
                    noErrShow = True
                    If TrSwitchAll.TraceVerbose Then Log("Renamed " & typeString & " Action " & item & vbTab & vbTab & vbTab & " Detail " & SingleAction.Item(item), LogLevel.Verbose)
                Else
                    SingleAction.Add(tAction.Item(item), item)
                End If
            Next

            'VB.net has a small bug with changing the collection value when looping the collection (which is done in this procedure), 
            'therefore only after the for loop the changedAction is saved to its collection. 

            'Now write the changed entries back to the returned HSEvents : 
            If noErrShow Then
                ' noErrShow here means at least one entry was renamed, which is what allows the
                ' write-back.
                tAction = SingleAction
                If SerializeObject(tAction, ati.DataIn) Then
                    'There's a small bug in the interface so I must make sure it leaves here right
                    Log(callback.UpdatePlugAction("LanvalinHue", ati.evRef, ati), LogLevel.Debug)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Asks the bridge with the given serial to start touchlink. When the bridge row's Philips flag
    ''' is set, it PUTs a config with touchlink set to BaseURL\config and succeeds only on
    ''' JSONErrorCode.Success. Otherwise it GETs BaseURL\touchlink\scan and succeeds only if the
    ''' reply text contains "scanstate". The result is the string "success" or "failed".
    ''' </summary>
    Public Function LampStealer(ByVal BridgeSerial As String) As String
        Dim URLtoCall As String

        If LanvalinProperties.MyBridgesTable.FindByBridgeSerial(BridgeSerial).Philips Then
            Dim bridgeConfig As New Hue.BridgeConfig
            Dim ret As Integer
            Dim json As ReturnResultJson
            URLtoCall = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(BridgeSerial).BaseURL & "\config"
            bridgeConfig.touchlink = True
            ret = BridgeApi.SendJsonCommand(URLtoCall, bridgeConfig, "PUT", json)
            If ret = JSONErrorCode.Success Then
                Log("TouchLink signal has been send. If the light blinks, the operation has been succesfull", LogLevel.Normal)
                Return "success"
            Else
                Log("Tried to send TouchLink signal. Failed with code " & CStr(ret), LogLevel._Error)
                Return "failed"
            End If
        Else
            'For non philips brides
            URLtoCall = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(BridgeSerial).BaseURL & "\touchlink\scan"
            Dim result As String = CStr(BridgeApi.GetJsonCommand(URLtoCall, "", True, "TouchLink"))

            If result IsNot Nothing Then
                If result.Contains("scanstate") Then
                    Log("TouchLink signal has been send. If the light blinks, the operation has been succesfull", LogLevel.Normal)
                    If TrSwitchAll.TraceVerbose Then Log(result, LogLevel.Verbose)
                    Return "success"
                End If
            End If
            Log("Tried to send TouchLink signal. Failed text " & result, LogLevel._Error)
            Return "failed"
        End If
    End Function

    ''' <summary>
    ''' Replaces spaces, punctuation and three accented letters with fixed four-digit codes from
    ''' 0055 to 0089, which CtrlRename reverses. For example, "Desk (2)" becomes
    ''' "Desk0055005620057".
    ''' </summary>
    Public Function CtrlName(Name As String) As String
        Name = Name.Replace(" ", "0055")
        Name = Name.Replace(" ", "0055")
        Name = Name.Replace("(", "0056")
        Name = Name.Replace(")", "0057")
        Name = Name.Replace("%", "0058")
        Name = Name.Replace("-", "0059")
        Name = Name.Replace("+", "0060")
        Name = Name.Replace("=", "0061")
        Name = Name.Replace("*", "0062")
        Name = Name.Replace("&", "0063")
        Name = Name.Replace("^", "0064")
        Name = Name.Replace("$", "0065")
        Name = Name.Replace("#", "0066")
        Name = Name.Replace("@", "0067")
        Name = Name.Replace("!", "0068")
        Name = Name.Replace("~", "0069")
        Name = Name.Replace("`", "0070")
        Name = Name.Replace(">", "0071")
        Name = Name.Replace("<", "0072")
        Name = Name.Replace(",", "0073")
        Name = Name.Replace(":", "0074")
        Name = Name.Replace(";", "0075")
        Name = Name.Replace("{", "0076")
        Name = Name.Replace("}", "0077")
        Name = Name.Replace("[", "0078")
        Name = Name.Replace("]", "0079")
        Name = Name.Replace("|", "0080")
        Name = Name.Replace("?", "0081")
        Name = Name.Replace("/", "0082")
        Name = Name.Replace("\", "0083")
        Name = Name.Replace("'", "0084")
        Name = Name.Replace(".", "0085")
        Name = Name.Replace("""", "0086")
        Name = Name.Replace("æ", "0087")
        Name = Name.Replace("ø", "0088")
        Name = Name.Replace("å", "0089")


        Return Name
    End Function
    ''' <summary>
    ''' Turns each four-digit code back into its character. For example, "Desk0055005620057" gives
    ''' back "Desk (2)". Any of these digit groups is converted, including one that was already in
    ''' the name before CtrlName ran.
    ''' </summary>
    Public Function CtrlRename(Name As String) As String
        Name = Name.Replace("0055", " ")
        Name = Name.Replace("0056", "(")
        Name = Name.Replace("0057", ")")
        Name = Name.Replace("0058", "%")
        Name = Name.Replace("0059", "-")
        Name = Name.Replace("0060", "+")
        Name = Name.Replace("0061", "=")
        Name = Name.Replace("0062", "*")
        Name = Name.Replace("0063", "&")
        Name = Name.Replace("0064", "^")
        Name = Name.Replace("0065", "$")
        Name = Name.Replace("0066", "#")
        Name = Name.Replace("0067", "@")
        Name = Name.Replace("0068", "!")
        Name = Name.Replace("0069", "~")
        Name = Name.Replace("0070", "`")
        Name = Name.Replace("0071", ">")
        Name = Name.Replace("0072", "<")
        Name = Name.Replace("0073", ",")
        Name = Name.Replace("0074", ":")
        Name = Name.Replace("0075", ";")
        Name = Name.Replace("0076", "{")
        Name = Name.Replace("0077", "}")
        Name = Name.Replace("0078", "[")
        Name = Name.Replace("0079", "]")
        Name = Name.Replace("0080", "|")
        Name = Name.Replace("0081", "?")
        Name = Name.Replace("0082", "/")
        Name = Name.Replace("0083", "\")
        Name = Name.Replace("0084", "'")
        Name = Name.Replace("0085", ".")
        Name = Name.Replace("0086", """")
        Name = Name.Replace("0087", "æ")
        Name = Name.Replace("0088", "ø")
        Name = Name.Replace("0089", "å")

        Return Name
    End Function

    ''' <summary>
    ''' Turns a button event code into a display label, with the manufacturer string choosing the
    ''' code table (the first table is the default). It is declared without As, so it returns an
    ''' Object holding a String. Unmatched codes in the first two tables return their own fallback
    ''' text. Unmatched codes for "LUMI.CUBE", and any other manufacturer, reach the final return.
    ''' </summary>
    Friend Function ButtonString(ByVal button As Integer, Optional ByVal Manufacturer As String = "Philips")

        If Manufacturer = "Philips" Then
            Select Case button
                Case TapValues.Button1
                    Return "1"
                Case TapValues.Button2
                    Return "2"
                Case TapValues.Button3
                    Return "3"
                Case TapValues.Button4
                    Return "4"
                Case RemotePhilips.ON_INITIAL
                    Return "On"
                Case RemotePhilips.ON_HOLD
                    Return "On holding"
                Case RemotePhilips.ON_SHORT
                    Return "On.."
                Case RemotePhilips.ON_RELEASE
                    Return "On released"

                Case RemotePhilips.OFF_INITIAL
                    Return "Off"
                Case RemotePhilips.OFF_HOLD
                    Return "Off holding"
                Case RemotePhilips.OFF_SHORT
                    Return "Off .."
                Case RemotePhilips.OFF_RELEASE
                    Return "Off released"

                Case RemotePhilips.UP_INITIAL
                    Return "Dim up"
                Case RemotePhilips.UP_HOLD
                    Return "Dim up holding"
                Case RemotePhilips.UP_SHORT
                    Return "Dim up .."
                Case RemotePhilips.UP_RELEASE
                    Return "Dim up released"

                Case RemotePhilips.DOWN_INITIAL
                    Return "Dim down"
                Case RemotePhilips.DOWN_HOLD
                    Return "Dim down holding"
                Case RemotePhilips.DOWN_SHORT
                    Return "Dim down .."
                Case RemotePhilips.DOWN_RELEASE
                    Return "Dim down released"

                Case Else
                    Return "Error"
            End Select
        ElseIf Manufacturer = "IKEA" Then
            Select Case button
                Case RemoteIKEA.ON_OFF
                    Return "On/Off"
                Case RemoteIKEA.DOWN_HOLD
                    Return "Dim down holding"
                Case RemoteIKEA.DOWN_INITIAL
                    Return "Dim down"
                Case RemoteIKEA.DOWN_RELEASE
                    Return "Dim down released"
                Case RemoteIKEA.UP_INITIAL
                    Return "Dim up"
                Case RemoteIKEA.UP_HOLD
                    Return "Dim up holding"
                Case RemoteIKEA.UP_RELEASE
                    Return "Dim up released"
                Case RemoteIKEA.NEXT_INITIAL
                    Return "Next"
                Case RemoteIKEA.NEXT_HOLD
                    Return "Next holding"
                Case RemoteIKEA.NEXT_RELEASE
                    Return "Next released"
                Case RemoteIKEA.PREVIOUS_INITIAL
                    Return "Previous"
                Case RemoteIKEA.PREVIOUS_HOLD
                    Return "Previous holding"
                Case RemoteIKEA.PREVIOUS_RELEASE
                    Return "Previous released"
                Case Else
                    Return "Unknown button code"
            End Select
        ElseIf Manufacturer = "LUMI.CUBE" Then
            Select Case button
                Case RemoteLUMICube.DOUBLE_1
                    Return "Double tap side 1"
                Case RemoteLUMICube.DOUBLE_2
                    Return "Double tap side 2"
                Case RemoteLUMICube.DOUBLE_3
                    Return "Double tap side 3"
                Case RemoteLUMICube.DOUBLE_4
                    Return "Double tap side 4"
                Case RemoteLUMICube.DOUBLE_5
                    Return "Double tap side 5"
                Case RemoteLUMICube.DOUBLE_6
                    Return "Double tap side 6"
                Case RemoteLUMICube.PUSH_1
                    Return "Push side 1"
                Case RemoteLUMICube.PUSH_2
                    Return "Push side 2"
                Case RemoteLUMICube.PUSH_3
                    Return "Push side 3"
                Case RemoteLUMICube.PUSH_4
                    Return "Push side 4"
                Case RemoteLUMICube.PUSH_5
                    Return "Push side 5"
                Case RemoteLUMICube.PUSH_6
                    Return "Push side 6"
                Case RemoteLUMICube.FLIP_1_2
                    Return "Flip to side 1 from 2"
                Case RemoteLUMICube.FLIP_1_3
                    Return "Flip to side 1 from 3"
                Case RemoteLUMICube.FLIP_1_4
                    Return "Flip to side 1 from 4"
                Case RemoteLUMICube.FLIP_1_5
                    Return "Flip to side 1 from 5"
                Case RemoteLUMICube.FLIP_1_6
                    Return "Flip to side 1 from 6"
                Case RemoteLUMICube.FLIP_2_1
                    Return "Flip to side 2 from 1"
                Case RemoteLUMICube.FLIP_2_3
                    Return "Flip to side 2 from 3"
                Case RemoteLUMICube.FLIP_2_4
                    Return "Flip to side 2 from 4"
                Case RemoteLUMICube.FLIP_2_5
                    Return "Flip to side 2 from 5"
                Case RemoteLUMICube.FLIP_2_6
                    Return "Flip to side 2 from 6"
                Case RemoteLUMICube.FLIP_3_1
                    Return "Flip to side 3 from 1"
                Case RemoteLUMICube.FLIP_3_2
                    Return "Flip to side 3 from 2"
                Case RemoteLUMICube.FLIP_3_4
                    Return "Flip to side 3 from 4"
                Case RemoteLUMICube.FLIP_3_5
                    Return "Flip to side 3 from 5"
                Case RemoteLUMICube.FLIP_3_6
                    Return "Flip to side 3 from 6"
                Case RemoteLUMICube.FLIP_4_1
                    Return "Flip to side 4 from 1"
                Case RemoteLUMICube.FLIP_4_2
                    Return "Flip to side 4 from 2"
                Case RemoteLUMICube.FLIP_4_3
                    Return "Flip to side 4 from 3"
                Case RemoteLUMICube.FLIP_4_5
                    Return "Flip to side 4 from 5"
                Case RemoteLUMICube.FLIP_4_6
                    Return "Flip to side 4 from 6"
                Case RemoteLUMICube.FLIP_5_1
                    Return "Flip to side 5 from 1"
                Case RemoteLUMICube.FLIP_5_2
                    Return "Flip to side 5 from 2"
                Case RemoteLUMICube.FLIP_5_3
                    Return "Flip to side 5 from 3"
                Case RemoteLUMICube.FLIP_5_4
                    Return "Flip to side 5 from 4"
                Case RemoteLUMICube.FLIP_5_6
                    Return "Flip to side 5 from 6"
                Case RemoteLUMICube.FLIP_6_1
                    Return "Flip to side 6 from 1"
                Case RemoteLUMICube.FLIP_6_2
                    Return "Flip to side 6 from 2"
                Case RemoteLUMICube.FLIP_6_3
                    Return "Flip to side 6 from 3"
                Case RemoteLUMICube.FLIP_6_4
                    Return "Flip to side 6 from 4"
                Case RemoteLUMICube.FLIP_6_5
                    Return "Flip to side 6 from 5"
                Case RemoteLUMICube.SHAKE
                    Return "Stirred well"
                Case RemoteLUMICube.WAKEUP
                    Return "Waking up"
            End Select
        End If
        Return "Unknown button code and manufacturer"
    End Function

    ''' <summary>
    ''' Timer elapsed handler that ends a scan period by stopping the module timer and clearing the
    ''' scanning flag.
    ''' </summary>
    Public Sub ScanNewLightsNow(sender As Object, e As ElapsedEventArgs)
        timer.Stop()
        scanning = False
    End Sub

    ''' <summary>
    ''' Rebuilds the Trace listeners from the current settings. It writes to LanvalinHue.log in the
    ''' Logs folder under gEXEPath when that folder exists, and directly in gEXEPath otherwise. When
    ''' starting is True, an existing log is first rotated to LanvalinHue-last.log.
    ''' </summary>
    Public Sub SetTraceOptions(Optional ByVal starting As Boolean = False)
        Dim consoleTl As New ConsoleTraceListener

        Dim logfileDir As String

        If Directory.Exists(gEXEPath & "/Logs") Then
            logfileDir = gEXEPath & "/Logs"
        Else
            logfileDir = gEXEPath
        End If
        LogFile = logfileDir & "/LanvalinHue.log"

        ' Listeners are flushed and closed before clearing, so the old file listener releases
        ' LanvalinHue.log before it is renamed or reopened.
        Trace.Flush()
        Trace.Close()

        Trace.Listeners.Clear()
        ' On start, the previous log is rotated to LanvalinHue-last.log. The old copy is deleted
        ' first because RenameFile fails when the target exists, and a failed delete is ignored.
        If File.Exists(LogFile) And starting Then
            Try
                IO.File.Delete(logfileDir & "/LanvalinHue-last.log")
            Catch ex As Exception

            End Try
            My.Computer.FileSystem.RenameFile(LogFile, "LanvalinHue-last.log")
        End If
        ' At trace level 4, which is TraceLevel.Verbose, with both outputs off, console output is
        ' switched on so verbose tracing still goes somewhere.
        If DebugTrace = 4 And Not LogToConsole And Not LogToFile Then LogToConsole = True

        TrSwitchAll.Level = CType(DebugTrace, TraceLevel)
        ' The file listener is always constructed, which opens the log file. It is closed straight
        ' away when file logging is off, so the file is not left held open.
        Dim fileTl As New TextWriterTraceListener(LogFile, "ToFileListener")
        fileTl.TraceOutputOptions = TraceOptions.DateTime
        'Add the Trace and the File Listener to the Trace Listeners collection.
        If LogToConsole Then System.Diagnostics.Trace.Listeners.Add(consoleTl)
        If LogToFile Then
            System.Diagnostics.Trace.Listeners.Add(fileTl)
            ' AutoFlush makes every trace write reach the file immediately rather than waiting for
            ' an explicit Flush.
            Trace.AutoFlush = True
        Else
            fileTl.Close()
        End If
    End Sub

    ''' <summary>
    ''' Light and group rows are both identified by the pair of bridge serial and ID, since IDs
    ''' repeat across bridges. The two overloads build the same key from either row type.
    ''' </summary>
    Friend Function GetIDKey(ByVal Row As HueDataSet.MyLightsTableRow) As IDKey
        Return New IDKey() With {.BridgeSerial = Row.BridgeSerial, .ID = Row.ID}
    End Function

    Friend Function GetIDKey(ByVal Row As HueDataSet.MyGroupsTableRow) As IDKey
        Return New IDKey() With {.BridgeSerial = Row.BridgeSerial, .ID = Row.ID}
    End Function
#End Region

    ''' <summary>
    ''' Periodic callback that does nothing until the plug-in is initialised and stops working once
    ''' EndAllThreads is set. Each tick checks animations, refreshes devices on every registered
    ''' bridge while NewDevices is set, then checks triggers. Exceptions are logged so that no error
    ''' escapes the callback.
    ''' </summary>
    Private Sub UpdateStatusTimer(o As Object)
        Try
            Dim looptime As Integer = 0

            If Not PluginInited Or EndAllThreads Then Return
            looptime = CheckAnimations(looptime)
            If NewDevices Then
                For Each bridgeRow As HueDataSet.MyBridgesTableRow In MyBridges.GetRegisteredBridges()
                    RefreshDevices(bridgeRow)
                Next
            End If
            CheckTriggers()

        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
        End Try

    End Sub

End Module
