' Handles postbacks from the controller management page by parsing the posted form data, then
' either answering the periodic "updatetime" poll or applying the user's inputs for a controller
' operation. The poll path streams status text from the running ControllerFunction. It chains an
' interface sync after some operations, closes the operation when it stops or times out, and
' restores the page controls. The other path walks the posted keys twice: first to choose the
' operation from an OpSelect_ field, then to apply region, close, file, network-ID, option,
' confirm, go and abort inputs. Both paths share page-level fields such as MyManageMode,
' ManageMode, MyManageModeInProgress, MyManageModeGo, MyManageModeAbort and LastIF, and they
' answer the browser by adding entries to divToUpdate and propertySet. An operation is expected to
' be selected, then confirmed, then started with go, and abort is honored only while one is in
' progress.
Imports System.Collections.Generic
Imports HomeSeerAPI

Imports System.Web
Imports System.Web.HttpUtility

Imports Scheduler
Imports System.Threading
Imports System.Linq
Imports System.IO
Imports System.IO.Ports
Imports System.IO.File
Imports Scheduler.clsJQuery.jqTabs
Imports Scheduler.clsJQuery
Imports HSPI_ZWave.ZWaveAPI
Imports HSPI_ZWave.Util
Imports HSPI_ZWave.HSPI

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    Friend Enum SliderState
        Whatever
        Open
        Closed
    End Enum

    Friend Enum eButton
        Nuttin
        Add_
        Delete_
        Init_
        Offline_
    End Enum






    ''' <summary>
    ''' data is the URL-encoded request body, which ParseQueryString splits into a
    ''' NameValueCollection; a key posted twice comes back as its values joined by commas. Nothing
    ''' is returned. Every result is added to divToUpdate (element id to new HTML) or propertySet
    ''' (element id to an attribute command such as "removeattr=disabled").
    ''' </summary>
    Private Sub postBackProcManage(data As String, user As String, userRights As Integer)
        Dim parts As Collections.Specialized.NameValueCollection
        Dim thisKey As String = ""
        Dim thisVal As String = ""
        ' Copied from gUsersUnique on entry. The close, select, offline and new-interface element
        ' ids below are built from it, so they name the interface recorded by an earlier postback,
        ' because gUsersUnique is reassigned only further down.
        Dim usersUnique As String = gUsersUnique
        Dim testSetting As Interface_INI_Data = Nothing
        Dim showregionset As String = ""

        ' Assigned only by the LastIF searches, which set it to the fully initialized interface
        ' whose Unique matches LastIF.
        Dim tAPI As ZWaveAPI = Nothing

        parts = HttpUtility.ParseQueryString(data)

        ' The poll handles progress, chaining, completion and timeout in that order, then leaves
        ' through Exit Sub without reading any other posted key.
        If parts("action") = "updatetime" Then

            ' Each status line gets a leading line break and is sent with "appenddiv=", so the
            ' client adds to the div instead of replacing it. Entries that are Nothing are
            ' skipped, and nothing is sent when no lines remain. The lines read are taken off the
            ' list, so the next poll sends only newer ones.
            If MyControllerFunc IsNot Nothing Then
                Dim newStatus As String = ""
                Dim sent As Integer = 0
                For Each item As String In MyControllerFunc.Status
                    sent += 1
                    If item Is Nothing Then Continue For
                    newStatus &= "<br>" & vbCrLf & item
                Next
                MyControllerFunc.Status.RemoveRange(0, sent)
                If newStatus <> "" Then
                    divToUpdate.Add("ZWC_Func", newStatus)
                    propertySet.Add("ZWC_Func", "appenddiv=")
                End If
            End If

            ' When an add, remove or replicate operation has stopped running on a network with
            ' more than one interface, a Sync All Interfaces operation is started in its place on
            ' the same poll.
            If MyManageModeInProgress Then
                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.Running = False Then

                        Dim tAPI2 As ZWaveAPI = MyControllerFunc.APITarget
                        If tAPI2 Is Nothing Then tAPI2 = tAPI
                        Dim mn As Boolean = False

                        If tAPI2 IsNot Nothing Then
                            Dim d As clsZWDataManager.clsZWStuff = Nothing
                            ' IFStuff_Get finds the network data by the target's home ID. An
                            ' IFace_Count of 2 or more sets mn, while a count of 1 leaves it
                            ' False, so nothing is chained on a single-interface network.
                            d = Globals.DM.IFStuff_Get(tAPI2.CTRL_HomeID)

                            If d IsNot Nothing Then
                                If d.IFace_Count > 1 Then mn = True

                            End If
                        End If

                        If mn Then


                            Dim act As Boolean = False

                            ' Only the two add modes, remove, replicate-receive and shift-primary
                            ' set act. Every other mode, including both sync modes, leaves it
                            ' False, so a finished sync never chains another sync.
                            Select Case MyManageMode
                                Case ZW_ControllerConst.enumMM.bb_Add_Node, ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                                    act = True
                                Case ZW_ControllerConst.enumMM.bb_Remove_Node
                                    act = True
                                Case ZW_ControllerConst.enumMM.dd_Replicate_Receive, ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                                    act = True
                            End Select

                            If act Then

                                If MyControllerFunc IsNot Nothing Then
                                    If MyControllerFunc.APITarget IsNot Nothing Then
                                        tAPI2 = MyControllerFunc.APITarget
                                    End If
                                End If
                                If tAPI2 Is Nothing Then tAPI2 = tAPI

                                Dim tp As ZWaveAPI = Nothing

                                ' If the target is not the network's main interface, the sync is
                                ' aimed at the main one instead. Any exception while walking
                                ' MyNetwork.gZWave.ZWMain is swallowed and tp stays Nothing, so
                                ' the sync then runs on the target itself.
                                Try
                                    If Not tAPI2.MyNetwork.gZWave.ZWMain.Equals(tAPI2) Then
                                        tp = tAPI2.MyNetwork.gZWave.ZWMain
                                    End If


                                Catch ex As Exception

                                End Try

                                Util.LogInfo("  ", MyControllerFunc, "")
                                Util.LogInfo("Automatically Starting Sync All Interfaces...", MyControllerFunc, "")

                                ' MyManageModeInProgress stays True and both mode fields switch to
                                ' ee_Sync_All. The completion block below therefore inspects the
                                ' new ControllerFunction rather than the finished one.
                                MyManageModeGo = False
                                MyManageModeInProgress = True
                                ManageMode = ZW_ControllerConst.enumMM.ee_Sync_All
                                MyManageMode = ManageMode


                                ' The finished function is replaced here. OperationTime is stamped
                                ' at creation, so the timeout check measures from the start of the
                                ' sync.
                                MyControllerFunc = New ControllerFunction

                                If tp Is Nothing Then
                                    MyControllerFunc.APITarget = tAPI2
                                Else
                                    ' hmmm - this is for when we shift primary at the moment...
                                    MyControllerFunc.APITarget = tp
                                End If
                                MyControllerFunc.Func = MyManageMode
                                MyControllerFunc.OperationTime = Date.Now

                                MyControllerFunc.Start()

                            End If

                        End If
                    End If

                End If
            End If

            Dim UpdateNetConfig As Boolean = False


            ' Completion: once the function reports it is not running, the operation is closed.
            ' The close, select, offline and new-interface controls are re-enabled, and the abort
            ' button for the current mode is disabled.
            If MyManageModeInProgress Then
                If MyControllerFunc IsNot Nothing Then
                    If Not MyControllerFunc.Running Then
                        MyManageModeInProgress = False
                        MyManageModeGo = False
                        propertySet.Add("CLOSE_" & usersUnique & "_ID598385", "button=disabled=false")
                        propertySet.Add("OpSelect_" & usersUnique & "_ID598385", "removeattr=disabled")
                        propertySet.Add("OFFLINE_" & usersUnique & "_ID598385", "removeattr=disabled")
                        propertySet.Add("SHOW_NEW_INTERFACE" & usersUnique & "_ID598385", "removeattr=disabled")

                        ' The abort button id embeds the numeric mode value. For example,
                        ' usersUnique "ABC" with a mode whose value is 5 gives
                        ' "ABORT_ABC-5_ID598385", the same layout the id=ABORT_ handling below
                        ' takes apart.
                        Dim swithid As String = "ABORT_" & usersUnique & "-" & Convert.ToInt32(MyManageMode).ToString & "_ID598385"

                        propertySet.Add(swithid, "button=disabled=true")

                        Dim SomeControllerOp_OnGoing As Boolean = False

                        ' Include-button mode is left as it is: the mode is not reset, nothing is
                        ' reinitialized and UpdateNetConfig stays False. Only the networks div is
                        ' refreshed.
                        If MyManageMode = ZW_ControllerConst.enumMM.bb_Include_Button Then

                        Else
                            ' For replicate, shift-primary, both sync, erase, move and restore
                            ' modes, settings are saved, the target's API is shut down and
                            ' Util.InitInterfaces is called. Any exception there is swallowed, so
                            ' the page still resets.
                            Select Case MyManageMode
                                Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                                    SomeControllerOp_OnGoing = True
                                Case ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                                    SomeControllerOp_OnGoing = True
                                Case ZW_ControllerConst.enumMM.ee_Sync_All
                                    SomeControllerOp_OnGoing = True
                                Case ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                                    SomeControllerOp_OnGoing = True
                                Case ZW_ControllerConst.enumMM.ff_Network_Erase
                                    SomeControllerOp_OnGoing = True
                                Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                                    SomeControllerOp_OnGoing = True

                                Case ZW_ControllerConst.enumMM.ff_Network_Restore
                                    SomeControllerOp_OnGoing = True
                            End Select

                            If SomeControllerOp_OnGoing Then

                                Try
                                    Util.SaveSettings(False)
                                    MyControllerFunc.APITarget.ShutDown_ZWaveAPI()
                                    Util.InitInterfaces(False)

                                Catch ex As Exception
                                End Try

                            End If
                            ' Every mode except include-button ends here as aa_No_Action, and
                            ' UpdateNetConfig is set so the LastIF search below runs.
                            MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            ManageMode = MyManageMode

                            UpdateNetConfig = True
                        End If


                        divToUpdate.Add("networks_div", GetConfiguredNetworks())
                    End If
                End If

                ' The timeout check runs after the completion block whenever an operation was in
                ' progress, so it only matters for a function that is still running.
                Dim cntrl_time_out As Boolean = False

                If MyControllerFunc IsNot Nothing Then

                    If MyControllerFunc.Running Then
                        ' A Date.MinValue start means none was recorded, so the first poll stamps
                        ' the time instead of timing out. Otherwise, with an Op_Timeout of 120 s
                        ' and a start 121 s ago, cntrl_time_out is set; at 119 s it is not.
                        If MyControllerFunc.OperationTime = Date.MinValue Then
                            MyControllerFunc.OperationTime = Date.Now
                        Else

                            If Date.Now.Subtract(MyControllerFunc.OperationTime).TotalSeconds > MyControllerFunc.Op_Timeout.TotalSeconds Then

                                cntrl_time_out = True

                            End If
                        End If
                    End If
                End If

                ' handle open ops time out, and handle aborting above this line
                If cntrl_time_out Then
                    ' On timeout, Abort is set on the function but the poll does not wait for it
                    ' to stop. The controls are reset the same way as on completion and the mode
                    ' returns to aa_No_Action.
                    divToUpdate.Add("zwave_errormessage", "Operation Aborted Due To Timeout!")

                    If MyControllerFunc Is Nothing = False Then MyControllerFunc.Abort = True

                    MyManageModeInProgress = False
                    MyManageModeGo = False
                    propertySet.Add("CLOSE_" & usersUnique & "_ID598385", "button=disabled=false")
                    propertySet.Add("OpSelect_" & usersUnique & "_ID598385", "removeattr=disabled")
                    propertySet.Add("OFFLINE_" & usersUnique & "_ID598385", "removeattr=disabled")
                    propertySet.Add("SHOW_NEW_INTERFACE" & usersUnique & "_ID598385", "removeattr=disabled")

                    Dim swithid As String = "ABORT_" & usersUnique & "-" & Convert.ToInt32(MyManageMode).ToString & "_ID598385"

                    propertySet.Add(swithid, "button=disabled=true")

                    divToUpdate.Add("networks_div", GetConfiguredNetworks())
                    ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                    MyManageMode = ManageMode
                    UpdateNetConfig = True

                End If
            End If


            ' LastIF holds the trimmed, upper-cased Unique taken from the last confirm, go or
            ' abort request. After an operation ends, every network is searched for a fully
            ' initialized interface with that Unique. The first match becomes tAPI and LastIF is
            ' cleared, so each request is matched at most once. A network whose GetStuff throws,
            ' or that has no interfaces, is skipped.
            If LastIF Is Nothing Then LastIF = ""
            If UpdateNetConfig Then
                If Not String.IsNullOrEmpty(LastIF.Trim) Then
                    Dim tn As clsZWNetwork_V3dot0 = Nothing
                    Dim td As clsZWDataManager.clsZWStuff = Nothing
                    Dim tAPI3 As ZWaveAPI = Nothing
                    Dim tmpB As Boolean = False
                    If Globals.DM.Network_Get_All IsNot Nothing Then
                        For Each tn In Globals.DM.Network_Get_All
                            If tn Is Nothing Then Continue For
                            If tn.gZWave Is Nothing Then Continue For

                            td = Nothing
                            Try
                                td = tn.GetStuff
                            Catch ex As Exception
                                td = Nothing
                            End Try
                            If td Is Nothing Then Continue For
                            If td.IFace_Count() < 1 Then Continue For

                            For cc = 0 To td.IFace_Count_MinusOne()
                                tAPI3 = td.IFace_Get_ByIndex(cc)
                                If tAPI3 Is Nothing Then Continue For
                                If tAPI3.InitFull = False Then Continue For

                                ' Both sides are trimmed and upper-cased, so "abc " posted in a
                                ' button id matches an interface whose Unique is "ABC".
                                If tAPI3.Unique.Trim.ToUpper = LastIF Then
                                    tmpB = True
                                    tAPI = tAPI3
                                    LastIF = ""
                                    Exit For
                                End If
                            Next
                            ' Exit For inside the inner loop leaves only that loop, so tmpB is
                            ' needed to stop the outer network loop as well.
                            If tmpB Then Exit For
                        Next
                    End If
                End If
            End If

            ' Error text from the function takes priority over the abort notice, and
            ' ErrorAcknowledged records that the error was shown. The abort notice is sent once,
            ' after which MyManageModeAbort is cleared.
            If MyControllerFunc IsNot Nothing Then
                If MyControllerFunc.ErrorString Is Nothing Then MyControllerFunc.ErrorString = ""
                If Not String.IsNullOrEmpty(MyControllerFunc.ErrorString.Trim) Then
                    divToUpdate.Add("zwave_errormessage", MyControllerFunc.ErrorString)
                    MyControllerFunc.ErrorAcknowledged = True
                Else
                    If MyManageModeAbort Then

                        divToUpdate.Add("zwave_errormessage", "Abort has been called for.")
                        MyManageModeAbort = False
                    End If
                End If
            End If

            Exit Sub
        End If

        ' Every non-poll postback first blanks the error div and the function's error string, so
        ' any message shown later comes from this request.
        divToUpdate.Add("zwave_errormessage", "")
        If MyControllerFunc IsNot Nothing Then MyControllerFunc.ErrorString = ""

        Dim processedcontrollertest As Boolean = False

        If parts Is Nothing = False Then
            If parts.Count > 0 Then

                Dim doManageHTML As Boolean = False

                ' AbortErase=Yes together with Cancel=True backs out of a pending erase. The mode
                ' is reset, and the manage HTML and operation list are rebuilt for the interface
                ' named by ISET.
                If parts("AbortErase") = "Yes" Then
                    If parts("Cancel") = "True" Then
                        MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                        ManageMode = MyManageMode

                        testSetting = gInterfaceSettings(parts("ISET"))
                        Dim oplist As jqDropList = GenOpList(testSetting, True)
                        Dim myHTML As String = GetManageHTML(testSetting, PageUserName)

                        divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)
                        divToUpdate.Add("oplist_select_" & testSetting.Unique, oplist.Build)

                    End If
                End If

                If MyControllerFunc IsNot Nothing Then
                    If MyControllerFunc.ErrorString Is Nothing Then MyControllerFunc.ErrorString = ""
                    If Not String.IsNullOrEmpty(MyControllerFunc.ErrorString.Trim) Then
                        divToUpdate.Add("zwave_errormessage", MyControllerFunc.ErrorString)
                        MyControllerFunc.ErrorAcknowledged = True
                    End If
                End If



                Dim ox As Integer = -1

                Dim opselect As Integer

                ' First pass: only an OpSelect_ key is acted on, and the text after its
                ' 9-character prefix is the interface key. For example, "OpSelect_ABC=3" selects
                ' mode 3 for interface ABC. A blank or non-integer value becomes -1 and is
                ' ignored. The testSetting found here carries over into the second pass.
                For index = 0 To parts.Count - 1
                    thisKey = parts.GetKey(index)
                    If String.IsNullOrEmpty(thisKey) Then Continue For
                    thisVal = parts(thisKey)


                    If Not StringIsNullOrEmpty(thisKey) Then

                        If thisKey.StartsWith("OpSelect_") And processedcontrollertest = False Then
                            testSetting = gInterfaceSettings(thisKey.Substring(9))


                            If Not String.IsNullOrEmpty(thisVal.Trim) Then
                                Try
                                    opselect = Convert.ToInt32(thisVal.Trim)
                                Catch ex As Exception
                                    opselect = -1
                                End Try
                            Else
                                opselect = -1
                            End If

                            If opselect >= 0 Then

                                ' An include-button mode does not block a new choice. It is
                                ' dropped first, so the in-progress check below passes.
                                If MyManageMode = ZW_ControllerConst.enumMM.bb_Include_Button Then
                                    MyManageModeInProgress = False
                                    ManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                                End If

                                ' A choice is ignored while another operation is in progress.
                                ' gUsersUnique records the chosen interface for later postbacks.
                                ' The manage HTML is redrawn, and the status list cleared so old
                                ' lines are not streamed, only when the posted id names this
                                ' select element.
                                If MyManageModeInProgress = False Then

                                    MyManageMode = opselect

                                    gUsersUnique = testSetting.Unique

                                    If testSetting IsNot Nothing Then
                                        If parts("id") IsNot Nothing Then
                                            If parts("id") = thisKey Then
                                                Dim myHTML As String = GetManageHTML(testSetting, PageUserName)
                                                divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)
                                                If MyControllerFunc IsNot Nothing Then MyControllerFunc.Status.Clear()

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next


                ' Second pass. Each handler below looks up the interface from its own key suffix
                ' only when no testSetting exists yet, so an OpSelect_ key in the same post
                ' decides which interface is used.
                For index = 0 To parts.Count - 1
                    thisKey = parts.GetKey(index)
                    If String.IsNullOrEmpty(thisKey) Then Continue For
                    thisVal = parts(thisKey)
                    If String.IsNullOrEmpty(thisVal) Then thisVal = ""
                    If Not StringIsNullOrEmpty(thisKey) Then

                        ' regionset_ sends the region number from the value, waits for the
                        ' RFSetRegion response, then issues a soft reset. A non-integer value or a
                        ' missing interface ends up in the catch, which writes the error to the
                        ' console.
                        If thisKey.StartsWith("regionset_") Then
                            If testSetting Is Nothing Then


                                Try

                                    testSetting = gInterfaceSettings(thisKey.Substring(10))
                                    Dim myb As ZW_ConstantsEnums.ZW_Response_Frame_Keys = testSetting.API.FUNC_ID_ZW_RFRegionSet(CInt(thisVal), False)

                                    testSetting.API.WaitForFinish(myb, "RFSetRegion", True, False)
                                    testSetting.API.FUNC_ID_SERIAL_API_SOFT_RESET()


                                Catch ex As Exception
                                    Console.WriteLine("Error setting region: " & ex.Message)
                                End Try


                            End If
                        End If

                        ' CLOSE_ returns to aa_No_Action and redraws the manage HTML, the
                        ' operation list and the networks div. The text after the 6-character
                        ' prefix is used only when no interface was chosen yet.
                        If thisKey.StartsWith("CLOSE_") Then
                            MyManageMode = ZW_ControllerConst.enumMM.aa_No_Action
                            ManageMode = MyManageMode
                            If testSetting Is Nothing Then testSetting = gInterfaceSettings(thisKey.Substring(6))

                            Dim myHTML As String = GetManageHTML(testSetting, PageUserName)

                            divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)

                            Dim oplist As jqDropList = GenOpList(testSetting, True)
                            divToUpdate.Add("oplist_select_" & testSetting.Unique, oplist.Build)

                            divToUpdate.Add("networks_div", GetConfiguredNetworks())

                        End If


                        ' File_ with a blank value clears MyManageModeFile. Otherwise the
                        ' extension is forced by the controller library string: "net" becomes
                        ' "net.zwave" when the library contains "6.01" or "4.05", and "net.nodes"
                        ' otherwise. The comparison ignores case, so "NET.ZWAVE" is kept unchanged
                        ' on the first kind.
                        If thisKey.StartsWith("File_") Then
                            If thisVal Is Nothing Then
                                MyManageModeFile = ""
                            Else
                                If String.IsNullOrEmpty(thisVal.Trim) Then
                                    MyManageModeFile = ""
                                Else
                                    MyManageModeFile = thisVal.Trim
                                    If testSetting Is Nothing Then
                                        testSetting = gInterfaceSettings(thisKey.Substring(5))
                                    End If

                                    If testSetting.API.CTRL_ZWLibrary.Contains("6.01") Or testSetting.API.CTRL_ZWLibrary.Contains("4.05") Then
                                        If Path.GetExtension(MyManageModeFile).ToLower <> ".zwave" Then
                                            MyManageModeFile &= ".zwave"
                                        End If
                                    Else
                                        If Path.GetExtension(MyManageModeFile).ToLower <> ".nodes" Then
                                            MyManageModeFile &= ".nodes"
                                        End If
                                    End If

                                    ' Characters invalid in a file name are replaced with "_"
                                    ' after the extension is added. The cleaned name is kept, but
                                    ' an error is still shown so the user sees the change. For
                                    ' example, "a/b" becomes "a_b.nodes" on a library without
                                    ' those version strings.
                                    Dim isInvalid As Boolean = False
                                    For Each c In System.IO.Path.GetInvalidFileNameChars()
                                        If MyManageModeFile.Contains(c) Then
                                            isInvalid = True
                                            MyManageModeFile = vblib.Replace(MyManageModeFile, c, "_")
                                        End If
                                    Next
                                    If isInvalid Then
                                        divToUpdate.Add("zwave_errormessage", "The file selected contains invalid characters.  Please correct and retry.")
                                    End If
                                    Dim myHTML As String = GetManageHTML(testSetting, PageUserName)

                                    divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)

                                End If
                            End If
                        End If

                        ' cooper
                        If thisKey.StartsWith("Cooper_") Then
                            ' Mid is 1-based, so position 8 starts just after the 7-character
                            ' prefix. A remainder containing another "_" is skipped. "on" or
                            ' "checked" sets the flag and any other value clears it, and the
                            ' checkbox is redrawn with receive wording in replicate-receive mode
                            ' and send wording otherwise.
                            Dim uniq As String = ""
                            uniq = vblib.Mid(thisKey, 8)
                            If uniq.Contains("_") Then
                                Continue For
                            End If


                            Select Case thisVal.Trim.ToLower
                                Case "on", "checked"
                                    MyManageModeCooper = True
                                Case Else
                                    MyManageModeCooper = False
                            End Select


                            If MyManageMode = ZW_ControllerConst.enumMM.dd_Replicate_Receive Then
                                divToUpdate.Add("CooperCBDiv_" & uniq, CooperCheckBox(uniq, "This is a Cooper-Wiring controller - receive extended network information.", True))
                            Else
                                divToUpdate.Add("CooperCBDiv_" & uniq, CooperCheckBox(uniq, "This is a Cooper-Wiring controller - send extended network information.", True))
                            End If

                        End If


                        ' A value is treated as a home ID only when it is non-blank and contains
                        ' "-". The old ID is rendered to text before parsing, and only a changed
                        ' ID clears confirm and go and redraws the page, so the user must confirm
                        ' again. If parsing fails, bytes 0 to 3 of MyManageModeMoveTo are set to
                        ' 0.
                        If thisKey.StartsWith("MoveToNet_") Then
                            Dim u As String = ""
                            u = vblib.Mid(thisKey, 11)

                            If thisVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(thisVal.Trim) AndAlso thisVal.Contains("-") Then


                                Dim s As String = ""
                                s = Util.HomeIDRawToString(MyManageModeMoveTo)

                                Try
                                    If testSetting Is Nothing Then testSetting = gInterfaceSettings(u)
                                    MyManageModeMoveTo = Util.HomeIDRawFromINIString(thisVal.Trim)
                                    If s <> Util.HomeIDRawToString(MyManageModeMoveTo) Then
                                        MyManageModeConfirm = False
                                        MyManageModeGo = False
                                        If testSetting IsNot Nothing Then
                                            Dim myHTML As String = GetManageHTML(testSetting, PageUserName)
                                            divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)
                                        End If

                                    End If
                                Catch ex As Exception
                                    Dim zy As Integer
                                    For zy = 0 To 3
                                        MyManageModeMoveTo(zy) = 0
                                    Next
                                End Try
                            End If
                        ElseIf thisKey.StartsWith("InclusionOfNet_") Then
                            ' Same handling as MoveToNet_, but for MyManageInclusionTo, with the
                            ' interface key after a 15-character prefix.
                            Dim u As String = ""
                            u = vblib.Mid(thisKey, 16)

                            If thisVal IsNot Nothing AndAlso Not String.IsNullOrEmpty(thisVal.Trim) AndAlso thisVal.Contains("-") Then


                                Dim s As String = ""
                                s = Util.HomeIDRawToString(MyManageInclusionTo)

                                Try
                                    If testSetting Is Nothing Then testSetting = gInterfaceSettings(u)
                                    MyManageInclusionTo = Util.HomeIDRawFromINIString(thisVal.Trim)
                                    If s <> Util.HomeIDRawToString(MyManageInclusionTo) Then
                                        MyManageModeConfirm = False
                                        MyManageModeGo = False
                                        If testSetting IsNot Nothing Then
                                            Dim myHTML As String = GetManageHTML(testSetting, PageUserName)
                                            divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)
                                        End If

                                    End If
                                Catch ex As Exception
                                    Dim zy As Integer
                                    For zy = 0 To 3
                                        MyManageInclusionTo(zy) = 0
                                    Next
                                End Try
                            End If
                        End If


                        ' The id value has the form ABORT_ followed by the interface key and the
                        ' mode number, separated by "-". For example, "ABORT_ABC-3" gives u "ABC"
                        ' and zz 3. The abort is honored only while an operation is in progress,
                        ' only for a defined mode, and only if that mode equals MyManageMode, so a
                        ' stale button for another mode does nothing.
                        If thisKey = "id" AndAlso thisVal.StartsWith("ABORT_") AndAlso thisVal.Contains("-") AndAlso MyManageModeInProgress Then

                            Dim u As String = ""

                            Dim zz As ZW_ControllerConst.enumMM = -1

                            u = vblib.Mid(thisVal, 7)
                            u = MidString(u, 1, "-")
                            Try
                                zz = Convert.ToInt32(MidString(vblib.Mid(thisVal, 7), 2, "-").Trim)
                            Catch ex As Exception
                                zz = -1
                            End Try
                            ' A mode number that fails to convert becomes -1, and IsDefined
                            ' rejects any value that is not a member of enumMM before it is
                            ' compared.
                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), zz) Then
                                If zz = MyManageMode Then
                                    LastIF = u.Trim.ToUpper

                                    If MyControllerFunc IsNot Nothing Then
                                        MyControllerFunc.Abort = True
                                    End If


                                    ' Along with the Abort flag set on the function, this flag
                                    ' makes the next poll show "Abort has been called for."
                                    MyManageModeAbort = True
                                End If
                            End If
                        End If

                        ' CONFIRM_ uses the same "key-mode" layout after a 8-character prefix, but
                        ' only while nothing is in progress. It records LastIF, marks the
                        ' operation confirmed and redraws the manage HTML so it reflects the
                        ' confirmation.
                        If thisKey = "id" AndAlso thisVal.StartsWith("CONFIRM_") AndAlso thisVal.Contains("-") AndAlso MyManageModeInProgress = False Then

                            Dim u As String = ""
                            Dim zz As ZW_ControllerConst.enumMM = -1

                            u = vblib.Mid(thisVal, 9)
                            u = MidString(u, 1, "-")
                            Try
                                zz = Convert.ToInt32(MidString(vblib.Mid(thisVal, 9), 2, "-").Trim)
                            Catch ex As Exception
                                zz = -1
                            End Try

                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), zz) Then
                                If zz = MyManageMode Then
                                    LastIF = u.Trim.ToUpper
                                    MyManageModeConfirm = True
                                    If testSetting IsNot Nothing Then
                                        Dim myHTML As String = GetManageHTML(testSetting, PageUserName)

                                        divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)
                                    End If
                                End If
                            End If
                        End If

                        ' GO_ uses the same layout after a 3-character prefix. It sets
                        ' MyManageModeGo and disables the select, offline and new-interface
                        ' controls until the poll's completion or timeout block re-enables them.
                        If thisKey = "id" AndAlso thisVal.StartsWith("GO_") AndAlso thisVal.Contains("-") AndAlso MyManageModeInProgress = False Then

                            Dim u As String = ""
                            Dim zz As ZW_ControllerConst.enumMM = -1

                            u = vblib.Mid(thisVal, 4)
                            u = MidString(u, 1, "-")
                            Try
                                zz = Convert.ToInt32(MidString(vblib.Mid(thisVal, 4), 2, "-").Trim)
                            Catch ex As Exception
                                zz = -1
                            End Try

                            If [Enum].IsDefined(GetType(ZW_ControllerConst.enumMM), zz) Then
                                If zz = MyManageMode Then
                                    LastIF = u.Trim.ToUpper
                                    MyManageModeGo = True
                                    If testSetting IsNot Nothing Then
                                        Dim myHTML As String = GetManageHTML(testSetting, PageUserName)

                                        divToUpdate.Add("manage_result_" & testSetting.Unique, myHTML)

                                        propertySet.Add("OpSelect_" & testSetting.Unique & "_ID598385", "addattr=disabled=disabled")
                                        propertySet.Add("OFFLINE_" & testSetting.Unique & "_ID598385", "addattr=disabled=disabled")
                                        propertySet.Add("SHOW_NEW_INTERFACE" & usersUnique & "_ID598385", "addattr=disabled=disabled")

                                    End If
                                End If
                            End If
                        End If

                    End If
                Next
                ' The same LastIF search as in the poll path, run only when doManageHTML is set
                ' and LastIF is not blank; a match becomes tAPI and clears LastIF.
                If doManageHTML AndAlso Not String.IsNullOrEmpty(LastIF.Trim) Then

                    tAPI = Nothing
                    Dim tn As clsZWNetwork_V3dot0 = Nothing
                    Dim tAPI3 As ZWaveAPI = Nothing
                    Dim td As clsZWDataManager.clsZWStuff = Nothing
                    Dim tmpB As Boolean = False
                    If Globals.DM.Network_Get_All IsNot Nothing Then
                        For Each tn In Globals.DM.Network_Get_All
                            If tn Is Nothing Then Continue For
                            If tn.gZWave Is Nothing Then Continue For

                            td = Nothing
                            Try
                                td = tn.GetStuff
                            Catch ex As Exception
                                td = Nothing
                            End Try
                            If td Is Nothing Then Continue For
                            If td.IFace_Count() < 1 Then Continue For

                            For cc = 0 To td.IFace_Count_MinusOne()
                                tAPI3 = td.IFace_Get_ByIndex(cc)
                                If tAPI3 Is Nothing Then Continue For
                                If tAPI3.InitFull = False Then Continue For

                                If tAPI3.Unique.Trim.ToUpper = LastIF Then
                                    tmpB = True
                                    tAPI = tAPI3
                                    LastIF = ""
                                    Exit For
                                End If
                            Next
                            If tmpB Then Exit For
                        Next
                    End If

                End If

            End If

        End If


    End Sub


End Class

End Namespace
