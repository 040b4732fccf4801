' A background loop keeps a synchronized, sorted cache of this plug-in's HomeSeer event triggers,
' keyed by event ref, trigger number and UID. It refreshes after each wait of up to five minutes
' on UpdateTriggerList_ARE. CheckSceneTrigger reads that cache under the same SyncRoot lock and
' fires each cached trigger whose deserialized data matches a home ID and scene. The other
' functions build HTML fragments for event-action setup: each scans zNet.MyDevices for nodes of
' one command-class kind and marks the device that the action's ZA_ref already names. UserCodeList
' may also query a node for its user-code count and save that count.
Imports System.Text
Imports System.Threading
Imports Newtonsoft
Imports FormsData = System.Collections.Specialized.NameValueCollection

Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler
Imports Zensys.ZWave
Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits ScsService
    Implements IPlugInAPI


    ''' <summary>
    ''' Runs an endless loop, so it needs a thread of its own. It ends only when an exception
    ''' escapes the loop, including ThreadAbortException, and each exit path clears
    ''' InUpdateTriggerList.
    ''' </summary>
    Friend Sub UpdateTriggerList_Proc()
        Try
            Do

                ' While InUpdateTriggerList is set, no refresh happens and the flag is checked
                ' again each second. At the end of each completed pass the flag is cleared.
                If InUpdateTriggerList Then System.Threading.Thread.Sleep(1000) : Continue Do

                Dim theTrigs() As HomeSeerAPI.IPlugInAPI.strTrigActInfo
                Dim key As String
                Dim EG As MyTrigInfo
                ' Gets each key that HomeSeer returns in this pass, so the prune step below can
                ' drop cached entries that are no longer present.
                Dim seenKeys As New List(Of String)

                key = ""

                ' A failing GetTriggers call becomes Nothing. That skips both the update and the
                ' prune, so the cache stays as it was. An empty but non-null array instead prunes
                ' every cached entry.
                Try
                    theTrigs = callback.GetTriggers("Z-Wave")
                Catch ex As Exception
                    theTrigs = Nothing
                End Try

                ' Created lazily as a synchronized wrapper over colTrigs_Sync. Callers lock
                ' colTrigs.SyncRoot for multi-step work such as index loops.
                If colTrigs Is Nothing Then
                    colTrigs_Sync = New SortedList
                    colTrigs = SortedList.Synchronized(colTrigs_Sync)
                End If

                If (theTrigs Is Nothing) = False AndAlso theTrigs.Count > 0 Then

                    For Each TI As HomeSeerAPI.IPlugInAPI.strTrigActInfo In theTrigs

                        ' Example: evRef 12, TANumber 1 and UID 305 give the key "K12_1_305". The
                        ' SortedList orders these keys as strings.
                        key = "K" & TI.evRef.ToString & "_" & TI.TANumber.ToString & "_" & TI.UID.ToString
                        seenKeys.Add(key)

                        SyncLock colTrigs.SyncRoot
                            ' The key is already in seenKeys before this block runs, so a trigger
                            ' whose handling throws here keeps any existing entry through the
                            ' prune.
                            Try

                                ' Entries are added or replaced here. A trigger that
                                ' GetTriggers no longer returns is removed after the pass. An existing
                                ' entry keeps its first TrigInfo; only evTrig is rebuilt.
                                If colTrigs.ContainsKey(key) = True Then

                                    ' Only DataIn longer than 10 bytes is treated as serialized
                                    ' trigger settings. Null or shorter data leaves evTrig
                                    ' Nothing, and CheckSceneTrigger then skips the entry.
                                    If TI.DataIn IsNot Nothing AndAlso TI.DataIn.Length > 10 Then

                                        ' Writing EG back with Remove then Add stores the rebuilt
                                        ' value under the same key. This makes the change stick
                                        ' whether the stored item is a reference or a boxed value.
                                        EG = colTrigs.Item(key)
                                        EG.evTrig = Nothing
                                        Try
                                            EG.evTrig = New EvTrig_ZWAVE
                                            ' A False return or a thrown exception both leave
                                            ' evTrig Nothing, so a corrupt payload disables scene
                                            ' matching for this trigger instead of stopping the
                                            ' pass.
                                            If DeSerializeObject(TI.DataIn, EG.evTrig, "[UTLP]", False) = False Then EG.evTrig = Nothing
                                        Catch ex As Exception
                                            EG.evTrig = Nothing
                                        End Try

                                        Try
                                            colTrigs.Remove(key)
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            colTrigs.Add(key, EG)
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        ' With no usable data, the existing entry loses its evTrig
                                        ' and stops matching scenes until a later pass brings back
                                        ' data longer than 10 bytes.
                                        EG = colTrigs.Item(key)
                                        EG.evTrig = Nothing
                                        Try
                                            colTrigs.Remove(key)
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            colTrigs.Add(key, EG)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                Else
                                    ' First sighting of this key: the entry captures TI, and TI is
                                    ' what TriggerFire later receives.
                                    If TI.DataIn IsNot Nothing AndAlso TI.DataIn.Length > 10 Then
                                        EG = New MyTrigInfo
                                        EG.TrigInfo = TI
                                        EG.evTrig = Nothing

                                        Try
                                            EG.evTrig = New EvTrig_ZWAVE
                                            If DeSerializeObject(TI.DataIn, EG.evTrig, "[UTLP(B)]", False) = False Then EG.evTrig = Nothing
                                        Catch ex As Exception
                                            EG.evTrig = Nothing
                                        End Try

                                        Try
                                            colTrigs.Add(key, EG)
                                        Catch ex As Exception
                                        End Try
                                    Else
                                        ' Cached even without settings, so the key survives the
                                        ' prune and is reused if data appears later.
                                        EG = New MyTrigInfo
                                        EG.TrigInfo = TI
                                        EG.evTrig = Nothing

                                        Try
                                            colTrigs.Add(key, EG)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                End If

                            Catch ex As Exception
                            End Try
                        End SyncLock

                    Next


                End If

                If theTrigs IsNot Nothing Then
                    SyncLock colTrigs.SyncRoot
                        ' Walks backwards so RemoveAt never shifts an index not yet visited.
                        ' Example: with keys at indices 0, 1 and 2 and only index 1 seen, index 2
                        ' is removed and then index 0.
                        For i As Integer = colTrigs.Count - 1 To 0 Step -1
                            If Not seenKeys.Contains(CStr(colTrigs.GetKey(i))) Then colTrigs.RemoveAt(i)
                        Next
                    End SyncLock
                End If

                ' Logs the loaded count once, after the first completed pass only.
                If UpdateTriggerList_FirstTime = False Then
                    hs.WriteLog("Z-Wave", colTrigs.Count.ToString & " event triggers were loaded from HomeSeer.")
                    UpdateTriggerList_FirstTime = True
                End If
                ' Marks when the cache was last rebuilt. The pause that follows waits up to
                ' 300,000 ms, or less if the event is signalled.
                TriggerListTime = Date.Now
                InUpdateTriggerList = False

                UpdateTriggerList_ARE.WaitOne(5 * 60 * 1000, True)
            Loop
        Catch exThd As System.Threading.ThreadAbortException
            ' After this exit the loop does not restart within this method.
            InUpdateTriggerList = False
        Catch ex As Exception
            InUpdateTriggerList = False
        End Try
    End Sub

    ''' <summary>
    ''' Rejects input early: an empty cache, a home ID that is null or not exactly 8 characters, or
    ''' a scene ID of 0. It fires every matching trigger, not just the first, and returns True if at
    ''' least one TriggerFire call did not throw.
    ''' </summary>
    Friend Shared Function CheckSceneTrigger(ByVal HomeID As String, ByVal SceneID As Byte) As Boolean
        If colTrigs Is Nothing Then Return False
        If colTrigs.Count < 1 Then Return False
        If HomeID Is Nothing Then Return False
        If HomeID.Length <> 8 Then Return False
        If SceneID < 1 Then Return False

        Dim TrigFired As Boolean = False
        Dim MTI As MyTrigInfo

        ' The lock is held for the whole scan, including the TriggerFire callbacks, so a refresh
        ' pass waits until firing finishes.
        SyncLock colTrigs.SyncRoot
            For i As Integer = 0 To colTrigs.Count - 1
                MTI = CType(colTrigs.GetByIndex(i), MyTrigInfo)
                If MTI.evTrig Is Nothing Then _
                Continue For
                ' Both comparisons use the values deserialized from the trigger's DataIn. The home
                ' ID match is an exact string comparison.
                If MTI.evTrig.HomeID = HomeID AndAlso MTI.evTrig.SceneID = SceneID Then
                    Try
                        callback.TriggerFire("Z-Wave", MTI.TrigInfo)
                        TrigFired = True
                    Catch ex As Exception
                        ' A failed fire is logged and the scan goes on to the remaining triggers.
                        Util.LogError("Exception triggering a Z-Wave trigger in HomeSeer: " & ex.Message, Nothing, "")
                    End Try
                End If
            Next
        End SyncLock

        If TrigFired = True Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns "Choose A Device:" followed by a drop list named "MeterDevice" plus sUnique, or an
    ''' HTML error or exception message in its place. Missing arguments give an empty string.
    ''' </summary>
    Private Function MeterList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim CI As clsZWaveDevice = Nothing

        Dim sbTemp As New StringBuilder
        Dim ZWDevices As List(Of clsZWaveDevice) = Nothing

        Dim JQDL As New clsJQuery.jqDropList("MeterDevice" & sUnique, "Events", True)
        ' The blank entry with value "-1" is always first, which lets the form hold no device
        ' choice.
        JQDL.AddItem(" ", "-1", True)

        Dim Found As Boolean = False

        Try
            ' An empty device manager or device list exits the Try block and falls through to the
            ' "no devices" message.
            If DM.Device_Count < 1 Then Exit Try
            ZWDevices = zNet.MyDevices
            If ZWDevices Is Nothing Then Exit Try
            If ZWDevices.Count < 1 Then Exit Try

            For Each CI In ZWDevices
                If CI Is Nothing Then Continue For
                Try
                    If CI.ZWRoot Is Nothing Then Continue For
                    If ZWave_Utils.ValidNode(CI.Node_ID) = False Then Continue For
                    ' Tests the device record's own CommandClass rather than the root node's class
                    ' list. Matches are listed in zNet.MyDevices order, unsorted.
                    If CI.ZWData.CommandClass <> CommandClasses.Types.Meter_V1 Then Continue For

                    ' Only the device whose dvRef equals EVA.ZA_ref gets True as the third
                    ' argument, so an existing action shows its device.
                    JQDL.AddItem(DeviceName(CI.dvRef), CI.dvRef.ToString, IIf(CI.dvRef = EVA.ZA_ref, True, False))
                    Found = True
                Catch ex As Exception
                    ' Any per-device exception abandons the whole list and returns the message
                    ' text instead.
                    Return "Exception (B) generating the list of meter devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next
        Catch ex As Exception
            Return "Exception (A) generating the list of meter devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try


        If Found = False Then Return HTML_Font("", "", "event_Txt_Error") _
                    & "There are no Z-Wave devices supporting the Meter Command Class.</font>"

        sbTemp.Append("Choose A Device:")
        sbTemp.Append(JQDL.Build)

        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Lists parent devices whose root node reports Configuration_V1. The drop list is named
    ''' "ConfigParamDevice" plus sUnique.
    ''' </summary>
    Private Function ConfigParamList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim CI As clsZWaveDevice = Nothing

        Dim sbTemp As New StringBuilder
        Dim ZWDevices As List(Of clsZWaveDevice) = Nothing

        Dim JQDL As New clsJQuery.jqDropList("ConfigParamDevice" & sUnique, "Events", True)
        JQDL.AddItem(" ", "-1", True)

        Dim Found As Boolean = False

        ' Keyed by dvRef, so entries come out in ref order. A duplicate dvRef makes NV.Add throw,
        ' and the function returns the "Exception (B)" text.
        Dim NV As New SortedList

        Try
            If DM.Device_Count < 1 Then Exit Try
            ZWDevices = zNet.MyDevices
            If ZWDevices Is Nothing Then Exit Try
            If ZWDevices.Count < 1 Then Exit Try

            For Each CI In ZWDevices
                If CI Is Nothing Then Continue For
                Try
                    If CI.ZWRoot Is Nothing Then Continue For
                    If CI.PARENT = False Then Continue For
                    If ZWave_Utils.ValidNode(CI.Node_ID) = False Then Continue For
                    If CI.ZWRoot.CheckClass(CommandClasses.Types.Configuration_V1) = False Then Continue For

                    NV.Add(CI.dvRef, DeviceName(CI.dvRef))
                    Found = True
                Catch ex As Exception
                    Return "Exception (B) generating the list of Configuration capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next
        Catch ex As Exception
            Return "Exception (A) generating the list of Configuration capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try

        ' Items are added only after the scan ends, so the order follows NV's sorted keys.
        For Each DE As DictionaryEntry In NV
            JQDL.AddItem(DE.Value, DE.Key.ToString, IIf(DE.Key = EVA.ZA_ref, True, False))
        Next


        If Found = False Then Return HTML_Font("", "", "event_Txt_Error") _
                    & "There are no Z-Wave devices supporting the Configuration Command Class.</font>"

        sbTemp.Append("Choose A Device:")
        sbTemp.Append(JQDL.Build)

        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Same pattern as ConfigParamList, but it keeps only child devices whose own record class is
    ''' SimpleAVControl.
    ''' </summary>
    Private Function SimpleAVList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim CI As clsZWaveDevice = Nothing

        Dim sbTemp As New StringBuilder
        Dim ZWDevices As List(Of clsZWaveDevice) = Nothing

        Dim JQDL As New clsJQuery.jqDropList("SimpleAVDevice" & sUnique, "Events", True)
        JQDL.AddItem(" ", "-1", True)

        Dim Found As Boolean = False

        Dim NV As New SortedList

        Try
            If DM.Device_Count < 1 Then Exit Try
            ZWDevices = zNet.MyDevices
            If ZWDevices Is Nothing Then Exit Try
            If ZWDevices.Count < 1 Then Exit Try

            For Each CI In ZWDevices
                If CI Is Nothing Then Continue For
                Try
                    If CI.ZWRoot Is Nothing Then Continue For
                    If CI.PARENT = True Then Continue For
                    If ZWave_Utils.ValidNode(CI.Node_ID) = False Then Continue For
                    If CI.ZWData.CommandClass <> CommandClasses.Types.SimpleAVControl Then Continue For

                    NV.Add(CI.dvRef, DeviceName(CI.dvRef))
                    Found = True
                Catch ex As Exception
                    Return "Exception (B) generating the list of Simple AV capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
                End Try
            Next
        Catch ex As Exception
            Return "Exception (A) generating the list of Simple AV capable devices for the Z-Wave Action: <br>" & vbCrLf & ex.Message
        End Try

        For Each DE As DictionaryEntry In NV
            JQDL.AddItem(DE.Value, DE.Key.ToString, IIf(DE.Key = EVA.ZA_ref, True, False))
        Next


        If Found = False Then Return HTML_Font("", "", "event_Txt_Error") _
                    & "There are no Z-Wave devices supporting the Simple AV Control Command Class.</font>"

        sbTemp.Append("Choose A Device:")
        sbTemp.Append(JQDL.Build)

        Return sbTemp.ToString
    End Function

    ''' <summary>
    ''' Builds a one-row table. The first cell holds the device list. A second cell holds a
    ''' user-number list when the action's device is among those listed. A third cell holds a
    ''' password box when the action sets a user code and a user number is chosen.
    ''' </summary>
    Private Function UserCodeList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim CI As clsZWaveDevice = Nothing

        Dim sbTemp As New StringBuilder
        Dim ZWDevices As List(Of clsZWaveDevice) = Nothing

        Dim JQDL As Scheduler.clsJQuery.jqDropList = Nothing
        Dim JQDL2 As New clsJQuery.jqDropList("UserDevice" & sUnique, "Events", True)
        JQDL2.AddItem(" ", "-1", True)

        Dim Found As Boolean = False
        Dim isDevSelected As Boolean = False
        Dim strName As String = ""
        Dim strRef As String = ""
        Dim usercodecount As Integer = 0

        ' Unlike the sibling lists, this function has no Try around the scan, so exceptions from
        ' the device calls reach the caller.
        If DM.Device_Count < 1 Then Return HTML_Font("", "", "event_Txt_Error") _
            & "There are no Z-Wave devices supporting the User Code Command Class.</font>"

        ZWDevices = zNet.MyDevices
        If ZWDevices Is Nothing Then GoTo EndOfList
        If ZWDevices.Count < 1 Then GoTo EndOfList

        For Each CI In ZWDevices
            If CI Is Nothing Then Continue For
            If ZWave_Utils.ValidNode(CI.Node_ID) = False Then Continue For
            If CI.PARENT = False Then Continue For
            If CI.ZWRoot Is Nothing Then Continue For
            If CI.ZWRoot.CheckClass(CommandClasses.Types.User_Code_V1) = True Then
                ' A stored count of 0 means the count is not known yet, so the node is queried. A
                ' node that still answers 0 is queried again on every render.
                If CI.ZWData.User_Codes_Count = 0 Then
                    usercodecount = CI.API(Nothing).App.USER_CODE_USERS_NUMBER_GET_Real(CI)

                    'make sure we store User Codes Count here
                    If usercodecount > 0 Then
                        ' A positive answer is saved to the device's configuration so later
                        ' renders use it directly. A failed save is ignored.
                        CI.ZWData.User_Codes_Count = usercodecount
                        Try
                            DoDBConfigItem(DBDoWhat.SaveZWDevice, CI, CI.dvRef)
                        Catch ex As Exception

                        End Try
                    End If
                Else 'use saved data
                    usercodecount = CI.ZWData.User_Codes_Count
                End If

                If usercodecount > 0 Then
                    strName = DeviceName(CI.dvRef)
                    strRef = CI.dvRef.ToString
                    JQDL2.AddItem(strName, strRef, IIf(CI.dvRef = EVA.ZA_ref, True, False))
                    Found = True

                    ' isDevSelected becomes True only if the action's ZA_ref is one of the listed
                    ' devices. This gates the user-number and code cells.
                    If CI.dvRef = EVA.ZA_ref Then isDevSelected = True
                End If
            End If
        Next


EndOfList:

        If Found = False Then Return HTML_Font("", "", "event_Txt_Error") _
                    & "There are no Z-Wave devices supporting the User Code Command Class.</font>"

        sbTemp.Append(HTML_StartTable(0, -1, -1, "", "", HTML_TableAlign.NotSet, -1, -1))
        sbTemp.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
        sbTemp.Append(HTML_StartCell("", 8, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
        sbTemp.Append("Choose A Device:")
        sbTemp.Append("<br>" & vbCrLf)
        sbTemp.Append(JQDL2.Build)
        sbTemp.Append("</td>" & vbCrLf)

        ' No saved device ref means no user-number list and no code box.
        If EVA.ZA_ref <= 0 Then GoTo DoRest

        CI = Nothing
        Try
            CI = DM.Device_Get(EVA.ZA_ref)
        Catch ex As Exception
            CI = Nothing
        End Try

        If (CI Is Nothing) = False AndAlso isDevSelected Then
            If CI.ZWData.User_Codes_Count > 0 Then
                JQDL = New clsJQuery.jqDropList("UserCodeLocation" & sUnique, "Events", True)
                JQDL.AddItem(" ", "-1", True)

                ' Example: a count of 30 gives items "User 1" to "User 30" with values "1" to
                ' "30", and the item equal to EVA.ZA_int is marked.
                For i As Integer = 1 To CI.ZWData.User_Codes_Count
                    JQDL.AddItem("User " & i.ToString, i.ToString, IIf(EVA.ZA_int = i, True, False))
                Next
            Else
                isDevSelected = False
            End If
        Else
            isDevSelected = False
        End If

DoRest:
        ' A user number below 1 hides the code box. The user-number list still appears if it was
        ' built above.
        If EVA.ZA_int < 1 Then isDevSelected = False

        If JQDL Is Nothing = False Then
            sbTemp.Append(HTML_StartCell("", 2, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
            sbTemp.Append("Choose User Number:")
            sbTemp.Append("<br>" & vbCrLf)
            sbTemp.Append(JQDL.Build)
            sbTemp.Append("</td>" & vbCrLf)
        End If

        Dim usercode As String = ""

        ' The code entry cell appears only for the ZW_Set_User_Code action subtype.
        If isDevSelected = True AndAlso EVA.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code Then
            If CI Is Nothing = False Then
                'get user code here (if any)
                If (CI.HSDV Is Nothing) = False AndAlso EVA.ZA_int > 0 AndAlso EVA.ZA_int < 200 Then
                    If usercode = "RESERVED" Then
                        sbTemp.Append(HTML_StartCell("", 2, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        sbTemp.Append("That user code location is reserved.")
                        sbTemp.Append("</td>" & vbCrLf)
                    Else
                        ' A stored code is decoded from its bytes as ASCII and becomes the text
                        ' box's initial value.
                        If Not EVA.ZA_UserCode Is Nothing AndAlso EVA.ZA_UserCode.Length > 0 AndAlso String.IsNullOrEmpty(usercode) Then
                            Dim objtemp() As Byte = Nothing

                            objtemp = EVA.ZA_UserCode
                            Dim objtemp2() As Byte = Nothing

                            objtemp2 = objtemp
                            usercode = System.Text.Encoding.ASCII.GetString(objtemp2)
                        End If

                        Dim JTB As New Scheduler.clsJQuery.jqTextBox("UserCode" & sUnique, "password", usercode, "Events", 6, True)
                        sbTemp.Append(HTML_StartCell("", 2, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
                        sbTemp.Append("Enter Code:")
                        sbTemp.Append(AddNBSP(1))
                        sbTemp.Append(JTB.Build)
                        sbTemp.Append("</td>" & vbCrLf)
                    End If
                End If
            End If
        End If

        ' Each path that reaches this line closes the row and the table opened above, whichever
        ' optional cells were added.
        sbTemp.Append("</tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

        Return sbTemp.ToString
    End Function


End Class
End Namespace
