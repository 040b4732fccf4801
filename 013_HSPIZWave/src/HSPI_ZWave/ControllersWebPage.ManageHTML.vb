' Builds the HTML for the Manage Controller panel of one selected interface, choosing the controls
' from the operation held in MyManageMode. Each render is one step of a state machine kept in
' shared page fields. When nothing is running, it offers START, or a Confirm button first for
' destructive modes. Once MyManageModeGo is set and ControllerOK() agrees, it clears Go, sets
' MyManageModeInProgress and ManageMode, and launches a new ControllerFunction bound to the
' interface's ZWaveAPI. Progress output has a scrolling region whose id is the same in every mode.
' Errors are not thrown; they are reported through divToUpdate and the log.
Imports System.Text
Imports HomeSeerAPI
Imports HSPI_ZWave
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Collections.Generic

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns the markup for the current MyManageMode. The result is an empty string for the
    ''' listed separator and group modes, and also for any mode that no Case matches. ISet supplies
    ''' two things: the ZWaveAPI that any started ControllerFunction targets, and the Unique string
    ''' appended to every control id. Beyond the return value, the method changes MyManageModeGo,
    ''' MyManageModeInProgress, ManageMode and MyControllerFunc, and it can queue entries in
    ''' divToUpdate and pageCommands.
    ''' </summary>
    Private Function GetManageHTML(ByRef ISet As Interface_INI_Data, ByVal user As String) As String
        ' Generate the Manage Controller HTML for a Selected Interface
        ' Parameter user returns which user is displaying the webpage.

        Dim IsOK As Boolean = True
        ' Every branch appends into this builder, and it is returned at the end even when a
        ' branch's Catch ran. A failure partway through therefore returns whatever markup was
        ' appended before the exception.
        Dim stb As New System.Text.StringBuilder
        Dim stbTemp As String = ""
        Dim NetName As String = ""
        ' Read once from ISet. Each branch hands this same object to ControllerFunction.APITarget,
        ' so the operation always runs against the interface the page was built for.
        Dim API As ZWaveAPI = ISet.API

        ' X is appended to every control id so the postback identifies the interface. For example,
        ' if Unique is "IF1" and the mode's integer value is 12, the start button id is
        ' "GO_IF1-12" and the close button id is "CLOSE_IF1".
        Dim X As String = ISet.Unique
        Select Case MyManageMode
            ' For these modes no controls are drawn, and the method returns an empty string before
            ' any builder output exists.
            Case ZW_ControllerConst.enumMM.xx_line, _
               ZW_ControllerConst.enumMM.xx_line1, _
               ZW_ControllerConst.enumMM.xx_line3, _
               ZW_ControllerConst.enumMM.xx_line4

                Return ""
            Case ZW_ControllerConst.enumMM.aa_No_Action, _
                 ZW_ControllerConst.enumMM.bb_Devices, _
                 ZW_ControllerConst.enumMM.cc_Optimize, _
                 ZW_ControllerConst.enumMM.dd_Replicate, _
                 ZW_ControllerConst.enumMM.ee_Sync, _
                 ZW_ControllerConst.enumMM.ff_Network, _
                 ZW_ControllerConst.enumMM.gg_Interface
                ' no selection
                Return ""
            ' These three scan modes share one flow. The first render offers START. A later
            ' render, once Go is set, swaps in ABORT plus a disabled CLOSE and launches the
            ' function.
            Case ZW_ControllerConst.enumMM.bb_Import_Scan, _
                ZW_ControllerConst.enumMM.bb_Rescan_Light, _
                ZW_ControllerConst.enumMM.bb_Rescan_Full
                'standard control with single go through completion.
                Try
                    ' Check to see if OK 
                    ControllerActionCheck(IsOK)
                    ' IsOK starts True and is handed to ControllerActionCheck. It is also cleared
                    ' here when the interface has no gZWave object, so neither button block below
                    ' can render.
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False

                    ' START needs four things: IsOK, no operation in progress, ManageMode back at
                    ' aa_No_Action, and no pending Go. Because this test requires Not
                    ' MyManageModeGo and the start block requires MyManageModeGo, the two blocks
                    ' never both run in one render.
                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        ' The id carries the interface and the mode as an integer, e.g.
                        ' "GO_IF1-12". The button therefore tells the postback both which
                        ' interface and which operation to start.
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        didgo = True
                    End If

                    ' VB's And does not short-circuit, so ControllerOK() is evaluated on every
                    ' render of this branch even when IsOK is already False.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        ' CLOSE is drawn disabled while the operation runs. Only ABORT is usable
                        ' at this point.
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False
                        ' Go is cleared just above, and InProgress is set before Start(). A later
                        ' render, even one arriving while the function is still running, then
                        ' fails both button conditions and cannot launch a second instance.
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        ' A fresh ControllerFunction replaces the previous one on each start. All
                        ' its properties are assigned before Start(), which is the last call in
                        ' every start block.
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        ' MyManageModeCooper is passed here although this branch draws no
                        ' checkbox. The function receives whatever value the field already holds.
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.Start()
                    End If
                    ' The spacing is added only when at least one button was emitted. This keeps
                    ' the scrolling region from being pushed down when the panel is idle and
                    ' unavailable.
                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    ' This is only the initial text of the ZWC_Func region. The same region id is
                    ' used in every branch that draws one.
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    ' The exception is not rethrown. The user sees a fixed message in the
                    ' zwave_errormessage element, the log gets the mode name and the exception
                    ' text, and the method still returns the partial markup.
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' This mode has no ABORT, no CLOSE and no scrolling region. The only output is START
            ' plus a note, and the function starts as soon as Go is set.
            Case ZW_ControllerConst.enumMM.bb_Include_Button
                ' Standard control to send an include button - SIS or Primary only

                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    ' Unlike the other modes, this test does not exclude a pending Go. When Go is
                    ' set while ManageMode is still aa_No_Action, START is drawn and the start
                    ' block below also runs in the same render.
                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) Then
                        Dim jss As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(jss.Build)
                        stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Each time you click START, a node information frame will be sent using the selected interface.</font>")
                    End If

                    ' Starting clears Go but leaves START on the page. Each further click sets Go
                    ' again, so each click sends one more node information frame.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Adding, unsecure adding and removing a node all share the scan flow: START when
            ' idle, then ABORT with a disabled CLOSE and launch once Go is set.
            Case ZW_ControllerConst.enumMM.bb_Add_Node, ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure, ZW_ControllerConst.enumMM.bb_Remove_Node
                ' Standard control to add or remove nodes
                Try
                    ' Check to see if OK 
                    ControllerActionCheck(IsOK)

                    If API.gZWave Is Nothing Then IsOK = False
                    Dim didgo As Boolean = False

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        didgo = True
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    ' For the unsecure add mode, an explanatory note becomes the first content of
                    ' the region.
                    If MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure Then
                        jsr.content = "<i>Note: This option is for use with devices that can be added either securely or non securely."
                        jsr.content &= "<br>check the device documentation. Battery devices added non securely will have longer battery life."
                        jsr.content &= "<br>Locks cannot be added using this method, they must always be added securely.</i><br>"
                    End If
                    ' This line appends with &= rather than assigning. The operational line
                    ' therefore follows the unsecure note when there is one; otherwise the region
                    ' simply starts with a line break.
                    jsr.content &= "<br>Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' The connectivity test and both optimize modes use inverted logic. START appears in
            ' every render except the one that launches the function, including renders while the
            ' operation is running.
            Case ZW_ControllerConst.enumMM.cc_Test_Connectivity, ZW_ControllerConst.enumMM.cc_Optimize_Network, ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                ' tests with start-> end process
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False

                    ' The Then part is empty on purpose. Only the Else path draws START, so START
                    ' is skipped exactly when the start block below will run.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then

                    Else

                        ' Show start button
                        If MyManageMode = ZW_ControllerConst.enumMM.cc_Test_Connectivity Then
                            Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                            stb.Append(js.Build)
                            didgo = True
                        Else
                            Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                            stb.Append(js.Build)
                            didgo = True
                        End If
                    End If

                    ' The condition is the same as the test above. In the render where START was
                    ' skipped, ABORT, the disabled CLOSE and the launch happen instead.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False

                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)

                End Try

            ' Receiving replicated network information draws an extended-information checkbox
            ' ahead of the buttons. Its stored value later reaches the function through
            ' CooperController.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Receive
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False
                    ' The checkbox is drawn whether or not IsOK holds. The user can therefore set
                    ' it before the controller becomes ready.
                    stb.Append(CooperCheckBox(X, "This is a Cooper-Wiring controller - receive extended network information.", False))
                    stb.Append("<br>" & vbCrLf)

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        didgo = True
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        ' CooperController is copied from the shared field at launch time. Its
                        ' value is whatever the checkbox postback last stored, not anything read
                        ' in this render.
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)

                End Try
            ' Sending follows the same flow as receiving. It has its own checkbox label, and the
            ' extended-information flag is passed through CooperController in the same way.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Send
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False
                    stb.Append(CooperCheckBox(X, "This is a Cooper-Wiring controller - send extended network information.", False))
                    stb.Append("<br>" & vbCrLf)

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        didgo = True
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)

                End Try

            ' Shifting the primary role adds a confirmation step before START, because this
            ' interface gives up its role in the network.
            Case ZW_ControllerConst.enumMM.dd_Replicate_Shift_Primary
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False
                    stb.Append(CooperCheckBox(X, "This is a Cooper-Wiring controller - send extended network information.", False))
                    stb.Append("<br>" & vbCrLf)

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        ' This is a two-step gate. Until MyManageModeConfirm is set, only a
                        ' CONFIRM_ button with an amber warning is shown. After confirmation the
                        ' same spot shows START with a red description.
                        If MyManageModeConfirm Then
                            Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                            stb.Append(js.Build)
                            didgo = True
                            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will use replication to send its network information to another controller and then that controller will become the PRIMARY controller for that network.</font>")
                        Else
                            Dim js As New clsJQuery.jqButton("CONFIRM_" & X & "-" & CInt(MyManageMode).ToString, "Confirm", PageName, True)
                            stb.Append(js.Build)
                            didgo = True
                            stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will copy its network information and then will be DEMOTED to a secondary controller.</font>")
                        End If
                    End If

                    ' The start block also requires MyManageModeConfirm. Go alone cannot launch
                    ' the shift if the confirmation flag is not set.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() And MyManageModeConfirm Then
                        ' we want to start, and ready to do so. 
                        Dim js As New clsJQuery.jqButton("ABORT_" & X & "-" & CInt(MyManageMode).ToString, "ABORT", PageName, True)
                        stb.Append(js.Build)
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.CooperController = MyManageModeCooper
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)

                End Try
            ' Both sync modes copy node information among interfaces on one network. With fewer
            ' than two interfaces there is nothing to sync with, so START is withheld.
            Case ZW_ControllerConst.enumMM.ee_Sync_All, ZW_ControllerConst.enumMM.ee_Sync_Single_IFace
                ' storage control operates on node storage on the controller
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    ' This check is guarded so IFace_Count is read only when gZWave exists. For
                    ' example, a network reporting one interface shows the red message, IsOK
                    ' becomes False, and no START is drawn.
                    If Not API.gZWave Is Nothing Then
                        If API.gZWave.IFace_Count < 2 Then
                            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "There are not enough interfaces on this network, or functioning on this network to complete this operation.</font>")
                            IsOK = False
                        End If
                    End If

                    Dim didgo As Boolean = False

                    ' No ABORT button is ever drawn for sync, which matches the warning text shown
                    ' next to START.
                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        If MyManageMode = ZW_ControllerConst.enumMM.ee_Sync_All Then
                            stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Note: You have selected to synchronize the node information amongst all interfaces on a network.</font>" & Web_UI_Util.HTML_StartFont("#FF0000") & " This operation can NOT be aborted once started.</font>")
                        Else
                            stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "This will synchronize the node information from the main interface for this network amongst the other interfaces on that network.</font>" & Web_UI_Util.HTML_StartFont("#FF0000") & " This operation can NOT be aborted once started.</font>")
                        End If

                        didgo = True
                    End If

                    ' When the sync starts, only a disabled CLOSE is drawn. Nothing on the page
                    ' can interrupt the operation.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then

                        ' Set the button states
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' The backup mode shows a filename box and START. At launch the name stored in
            ' MyManageModeFile is passed to the function as BRFilename.
            Case ZW_ControllerConst.enumMM.ff_Network_Backup
                ' standard control to back up network to file
                Try

                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then

                        ' set filename for those who want to override default

                        Dim sDefaultFile As String = ""
                        ' Normalising Nothing to an empty string lets the Trim call below run
                        ' without a null check.
                        If MyManageModeFile Is Nothing Then MyManageModeFile = ""

                        ' A blank stored name falls back to the dated default from the API.
                        ' Otherwise the stored name is offered again.
                        If String.IsNullOrEmpty(MyManageModeFile.Trim) Then
                            sDefaultFile = API.Get_ZWave_Filename_Append_Date
                        Else
                            sDefaultFile = MyManageModeFile
                        End If

                        ' A name that already exists in the Data\Z-Wave folder under gExePath is
                        ' replaced by the dated default. For example, if the stored name is
                        ' "net1.zwave" and that file is present, the box shows the dated name
                        ' instead, so the default offered does not collide with an existing file.
                        If System.IO.File.Exists(Util.FixPath(gExePath & "\Data\Z-Wave\" & sDefaultFile)) Then

                            sDefaultFile = API.Get_ZWave_Filename_Append_Date
                        End If

                        ' The box id "File_" & X is the field the postback reads. The default
                        ' computed above is only the initial text, 30 characters wide.
                        Dim jst As New clsJQuery.jqTextBox("File_" & X, "text", sDefaultFile, PageName, 30, True)
                        stb.Append(jst.Build)

                        stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Enter a filename to save the network information into, or use the default name provided.</font>")
                        stb.Append("<br>" & vbCrLf)

                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        didgo = True
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 

                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        ' The launch uses MyManageModeFile, not the sDefaultFile local above. The
                        ' name saved is whatever the shared field holds when Go is acted on.
                        MyControllerFunc.BRFilename = MyManageModeFile
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Restoring is gated three ways. A file must be chosen that exists, the user must
            ' confirm, and only then does START launch the overwrite.
            Case ZW_ControllerConst.enumMM.ff_Network_Restore
                ' verify selected file, and load file from directory

                Try

                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim FileExists As Boolean = False
                    Dim didgo As Boolean = False

                    ' A Go without confirmation is dropped at once. This prevents a START request
                    ' from launching an overwrite that was never confirmed, and it lets the idle
                    ' block below redraw the file list.
                    If MyManageModeGo And (Not MyManageModeConfirm) Then
                        MyManageModeGo = False
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then

                        ' choose a file to load from


                        Dim sPath As String
                        ' FixPath is applied to the combined path. The backup branch uses the same
                        ' folder to decide whether a name is already taken.
                        sPath = Util.FixPath(gExePath & "\Data\Z-Wave")


                        Dim sAns() As String
                        ' The CTRL_ZWLibrary string decides which backup format is listed. If it
                        ' contains either of the two substrings, *.zwave files are offered;
                        ' otherwise *.nodes files are. The same test later chooses the extra note
                        ' in the confirmation text.
                        If API.CTRL_ZWLibrary.Contains("6.01") Or API.CTRL_ZWLibrary.Contains("4.05") Then    ' 4.05 added to deal with key error here
                            sAns = System.IO.Directory.GetFiles(sPath, "*.zwave", System.IO.SearchOption.TopDirectoryOnly)
                        Else
                            sAns = System.IO.Directory.GetFiles(sPath, "*.nodes", System.IO.SearchOption.TopDirectoryOnly)
                        End If

                        Dim jsDL As New clsJQuery.jqDropList("File_" & X, PageName, True)
                        ' The placeholder has a single space as its value. The handler can then
                        ' tell no choice apart from a real filename.
                        jsDL.AddItem("(Choose A File)", " ", True)
                        For Each s As String In sAns
                            If s Is Nothing Then Continue For
                            If String.IsNullOrEmpty(s.Trim) Then Continue For

                            ' GetFiles returns full paths. Only the bare name is shown and used as
                            ' the item value, so it can be compared with the stored
                            ' MyManageModeFile.
                            s = System.IO.Path.GetFileName(s)
                            ' The comparison trims and lower-cases both sides. A stored "
                            ' Net.ZWAVE" therefore selects "net.zwave". The AndAlso keeps a
                            ' Nothing field from being trimmed.
                            If Not MyManageModeFile Is Nothing AndAlso s.Trim.ToLower = MyManageModeFile.Trim.ToLower Then
                                jsDL.AddItem(s, s, True)
                                ' FileExists is set only when the selected item is actually
                                ' present on disk. It is the flag that decides whether any Confirm
                                ' or START button appears.
                                If System.IO.File.Exists(Util.FixPath(sPath & "\" & s)) Then FileExists = True
                            Else
                                jsDL.AddItem(s, s, False)
                            End If
                        Next

                        stb.Append(jsDL.Build)

                        If FileExists = False Then stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Choose a file to be restored to the selected interface.</font>")
                        stb.Append("<br>" & vbCrLf)

                        ' Without a valid selection no button is drawn. The user must pick a file
                        ' and post back first.
                        If FileExists Then
                            If MyManageModeConfirm Then
                                Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the network information contained in " & MyManageModeFile & "</font>")
                            Else
                                Dim js As New clsJQuery.jqButton("CONFIRM_" & X & "-" & CInt(MyManageMode).ToString, "Confirm", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                Dim a As String = Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the network information contained in " & MyManageModeFile & _
                                      "<br>NOTE: Do not use this function to restore to a secondary inferface!"
                                ' For library strings without either substring, the confirmation
                                ' also warns that node information is sent to a server for
                                ' processing.
                                If API.CTRL_ZWLibrary.Contains("6.01") Or API.CTRL_ZWLibrary.Contains("4.05") Then
                                    ' local conversion, no extra text needed
                                Else
                                    a &= "<br>NOTE: Your node information will be sent to a server for processing. No personal information is sent and no information is saved on the server."
                                End If

                                a &= "</font>"

                                stb.Append(a)

                            End If
                        End If
                    End If

                    ' Launching needs MyManageModeConfirm as well as Go. The file passed on is
                    ' MyManageModeFile, the name matched in the list above.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() And MyManageModeConfirm Then
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.BRFilename = MyManageModeFile
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Moving a network offers every other known network as a source. It then uses the same
            ' select, confirm and start sequence as the restore mode.
            Case ZW_ControllerConst.enumMM.ff_Network_MoveNet
                ' standard control to restore a network that existed at a different address.
                Try

                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim FileExists As Boolean = False
                    Dim didgo As Boolean = False

                    If MyManageModeGo And (Not MyManageModeConfirm) Then
                        MyManageModeGo = False
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then

                        ' choose a network to load from 

                        Dim jsDL As New clsJQuery.jqDropList("MoveToNet_" & X, PageName, True)
                        jsDL.AddItem("(Choose A Network)", " ", True)

                        Dim TempNet As clsZWNetwork_V3dot0 = Nothing
                        Dim TempNetCheck As Boolean = False

                        ' Network_Get_All is called once for the null test and again for the loop.
                        ' An empty result leaves only the placeholder in the list.
                        If Not DM.Network_Get_All() Is Nothing Then
                            For Each TempNet In DM.Network_Get_All

                                TempNetCheck = False
                                If TempNet Is Nothing Then Continue For
                                ' The interface's own network is skipped, since it cannot be its
                                ' own source.
                                If TempNet.HomeID = API.CTRL_HomeID Then Continue For ' not current net

                                ' A network is preselected only when MyManageModeMoveTo is a valid
                                ' HomeID and its string form equals this network's HomeID.
                                ' FileExists then means a source network has been chosen.
                                If ZWave_Utils.ValidHomeID(MyManageModeMoveTo) And TempNet.HomeID = Util.HomeIDRawToString(MyManageModeMoveTo) Then
                                    TempNetCheck = True
                                    FileExists = True   ' we are re-using this!
                                End If

                                ' The label is the friendly name followed by the HomeID in
                                ' brackets. For example, a network named "Upstairs" with HomeID H1
                                ' is listed as "Upstairs (H1)", while one without a friendly name
                                ' shows just H1.
                                NetName = DM.GetFriendly(TempNet.HomeID)
                                If NetName Is Nothing Then NetName = ""
                                If String.IsNullOrEmpty(NetName.Trim) Then
                                    NetName = TempNet.HomeID
                                Else
                                    NetName &= " (" & TempNet.HomeID & ")"
                                End If

                                ' The item value is the INI-string form of the raw HomeID, not the
                                ' display HomeID. The postback value is therefore in the raw
                                ' format that MyManageModeMoveTo is compared in.
                                jsDL.AddItem(NetName, Util.HomeIDRawToINIString(TempNet.HomeIDRaw), TempNetCheck)
                            Next
                        End If

                        stb.Append(jsDL.Build)

                        If FileExists = False Then stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Choose a network to be restored to the selected interface.</font>")
                        stb.Append("<br>" & vbCrLf)

                        ' Confirm and START are offered only once a source network is selected.
                        ' The warning names the selected network by its HomeID string.
                        If FileExists Then
                            If MyManageModeConfirm Then
                                Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageModeMoveTo) & "</font>")
                            Else
                                Dim js As New clsJQuery.jqButton("CONFIRM_" & X & "-" & CInt(MyManageMode).ToString, "Confirm", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageModeMoveTo) & "</font>")

                            End If
                        End If
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() And MyManageModeConfirm Then
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        ' The chosen network is passed as its raw HomeID, alongside the mode and
                        ' the stored filename.
                        MyControllerFunc.MoveToHomeIDRaw = MyManageModeMoveTo
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.BRFilename = MyManageModeFile
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Making this interface an inclusion controller of another network lists only networks
            ' that can accept it. The flow is then select, confirm and start, as for moving a
            ' network.
            Case ZW_ControllerConst.enumMM.ff_Network_Create_Inclusion
                ' standard control to make a controller into a temp inclusion controller of a secondary
                Try

                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim FileExists As Boolean = False
                    Dim didgo As Boolean = False

                    If MyManageModeGo And (Not MyManageModeConfirm) Then
                        MyManageModeGo = False
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then

                        ' choose a network to join 

                        Dim jsDL As New clsJQuery.jqDropList("InclusionOfNet_" & X, PageName, True)
                        jsDL.AddItem("(Choose A Network)", " ", True)

                        Dim TempNet As clsZWNetwork_V3dot0 = Nothing
                        Dim TempNetAPI As ZWaveAPI = Nothing
                        Dim TempStuff As clsZWDataManager.clsZWStuff = Nothing
                        Dim TempNetCheck As Boolean = False
                        Dim HasSecondary As Boolean = False

                        If Not DM.Network_Get_All() Is Nothing Then
                            For Each TempNet In DM.Network_Get_All

                                HasSecondary = False
                                TempNetCheck = False
                                If TempNet Is Nothing Then Continue For
                                If TempNet.HomeID = API.CTRL_HomeID Then Continue For ' not current net

                                ' make sure we have at least one controller that is capable on the network that can process an inclusion.
                                TempStuff = TempNet.GetStuff
                                If TempStuff Is Nothing Then Continue For
                                If TempStuff.IFace_Count < 1 Then Continue For

                                ' The loop runs from 0 to IFace_Count_MinusOne, which is one index
                                ' per interface. Interfaces that are missing or not fully
                                ' initialised are skipped, and the first one where CTRL_IsSUCorSIS
                                ' is True ends the search.
                                For IFaceIndex As Integer = 0 To TempStuff.IFace_Count_MinusOne
                                    TempNetAPI = TempStuff.IFace_Get_ByIndex(IFaceIndex)
                                    If TempNetAPI Is Nothing Then Continue For
                                    If Not TempNetAPI.InitFull Then Continue For
                                    If TempNetAPI.CTRL_IsSUCorSIS Then
                                        HasSecondary = True
                                        Exit For
                                    End If
                                Next

                                ' Networks with no qualifying interface never reach the list. A
                                ' stored MyManageInclusionTo pointing at such a network therefore
                                ' cannot be preselected, and no buttons appear.
                                If Not HasSecondary Then Continue For

                                ' Preselection mirrors the move-network mode but uses
                                ' MyManageInclusionTo. FileExists again stands for "a network is
                                ' selected".
                                If ZWave_Utils.ValidHomeID(MyManageInclusionTo) And TempNet.HomeID = Util.HomeIDRawToString(MyManageInclusionTo) Then
                                    TempNetCheck = True
                                    FileExists = True   ' we are re-using this!
                                End If

                                NetName = DM.GetFriendly(TempNet.HomeID)
                                If NetName Is Nothing Then NetName = ""
                                If String.IsNullOrEmpty(NetName.Trim) Then
                                    NetName = TempNet.HomeID
                                Else
                                    NetName &= " (" & TempNet.HomeID & ")"
                                End If

                                jsDL.AddItem(NetName, Util.HomeIDRawToINIString(TempNet.HomeIDRaw), TempNetCheck)
                            Next
                        End If

                        stb.Append(jsDL.Build)

                        If FileExists = False Then stb.Append(Web_UI_Util.HTML_StartFont("#008000") & "Choose a network for the selected interface to become an Inclusion Controller of.</font>")
                        stb.Append("<br>" & vbCrLf)

                        If FileExists Then
                            If MyManageModeConfirm Then
                                Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageInclusionTo) & "</font>")
                            Else
                                Dim js As New clsJQuery.jqButton("CONFIRM_" & X & "-" & CInt(MyManageMode).ToString, "Confirm", PageName, True)
                                stb.Append(js.Build)
                                didgo = True

                                stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be OVERWRITTEN with the information from network " & Util.HomeIDRawToString(MyManageInclusionTo) & "</font>")

                            End If
                        End If
                    End If

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() And MyManageModeConfirm Then
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        ' The target network reaches the function as CreateInclusionOnIDRaw, and
                        ' the raw HomeID format is kept.
                        MyControllerFunc.CreateInclusionOnIDRaw = MyManageInclusionTo
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.BRFilename = MyManageModeFile
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Erasing uses the confirm-then-start sequence. While unconfirmed, it also opens a
            ' modal dialog explaining the consequences.
            Case ZW_ControllerConst.enumMM.ff_Network_Erase
                ' standard control to ERASE the network and network information
                ' Perform the confirm or go button, and the control algorithm if go is on.
                Try

                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    ' As with restore, a Go that arrives before confirmation is discarded, so the
                    ' erase cannot start unconfirmed.
                    If MyManageModeGo And (Not MyManageModeConfirm) Then MyManageModeGo = False

                    Dim didgo As Boolean = False

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        If MyManageModeConfirm Then
                            Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                            stb.Append(js.Build)
                            didgo = True
                            stb.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>This operation can NOT be aborted once started.  This will ERASE all information in interface " & API.gFriendlyName & "!!!</b></font>")
                        Else
                            Dim js As New clsJQuery.jqButton("CONFIRM_" & X & "-" & CInt(MyManageMode).ToString, "Confirm", PageName, True)
                            stb.Append(js.Build)
                            didgo = True

                            stb.Append(Web_UI_Util.HTML_StartFont("#D58000") & "Please confirm: The interface " & API.gFriendlyName & " will be ERASED and given a new HomeID (Network Address).  This cannot be undone.</font>")
                            ' The dialog is built as its own small form. The hidden ISET field
                            ' carries X, so a reply from the dialog identifies the interface being
                            ' erased.
                            Dim stbb As New System.Text.StringBuilder
                            stbb.Append(clsPageBuilder.FormStart("eventdelate", "controlform", "post"))
                            stbb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Important", "Ok"))
                            stbb.Append("<input  name='ISET' value='" & X & "' type='hidden'>")  ' these are two asp buttons to emulate
                            stbb.Append("<input  name='AbortErase' value='Yes' type='hidden'>")
                            stbb.Append("Note: The erase operation deletes all Z-Wave information from your controller." & _
                                  "<br>It also removes the Z-Wave node ID from all of your existing Z-Wave devices." & _
                                  "<br>After this procedure, your devices will no longer function." & _
                                  "<br>You will need to re-add your devices." & _
                                  "<br>If you plan on restoring your Z-Wave node information from a backup file," & _
                                  "<br>use the ""Restore a Network to this Interface option"".")
                            stbb.Append(clsPageBuilder.FormEnd())
                            ' The dialog markup is delivered through divToUpdate into the
                            ' dyndialog element. The opendialog page command then shows it, so it
                            ' appears during the Confirm step only.
                            divToUpdate.Add("dyndialog", stbb.ToString)
                            pageCommands.Add("opendialog", "dyndialog")
                        End If

                    End If

                    ' An erase, once launched, gets only a disabled CLOSE and never an ABORT,
                    ' which matches the warning shown with START.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() And MyManageModeConfirm Then
                        Dim jss As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                        jss.enabled = False
                        stb.Append(jss.Build)
                        didgo = True

                        ' Start the control function
                        MyManageModeGo = False

                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Restarting a single interface shows START with a warning. A disabled CLOSE and the
            ' scrolling region are added on every render of this mode.
            Case ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                ' show button to restart this particular controller ONLY - not net, not full diagnostic
                Try
                    ControllerActionCheck(IsOK)
                    If API.gZWave Is Nothing Then IsOK = False

                    Dim didgo As Boolean = False

                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        stb.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#D58000") & "<b>Clicking START will cause the selected controller to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)
                        didgo = True
                    End If

                    ' Unlike the earlier modes, CLOSE is appended on every render of this branch,
                    ' so didgo is always True and the spacing is always added.
                    Dim js2 As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                    js2.enabled = False
                    stb.Append(js2.Build)
                    didgo = True

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                    ' The launch check runs after all markup is appended. The page looks the same
                    ' whether or not the restart starts in this render.
                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        ' Start the control function
                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try
            ' Both wider restart modes share this flow; only the warning beside START differs. One
            ' warning covers every controller on this interface's network, the other every
            ' connected controller.
            Case ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network, ZW_ControllerConst.enumMM.gg_Interface_Restart_All
                ' show button to restart all controllers on the network, or all controllers
                Try
                    ' Here IsOK comes from ControllerActionCheck alone. This branch has no test of
                    ' API.gZWave.
                    ControllerActionCheck(IsOK)
                    Dim didgo As Boolean = False
                    If IsOK And (Not MyManageModeInProgress) And (ManageMode = ZW_ControllerConst.enumMM.aa_No_Action) And (Not MyManageModeGo) Then
                        Dim js As New clsJQuery.jqButton("GO_" & X & "-" & CInt(MyManageMode).ToString, "START", PageName, True)
                        stb.Append(js.Build)
                        If MyManageMode = ZW_ControllerConst.enumMM.gg_Interface_Restart_All_Network Then
                            stb.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Clicking START will cause ALL controllers on the selected interface's Network to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)
                        Else
                            stb.Append(Web_UI_Util.AddNBSP(4) & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Clicking START will cause ALL controllers connected to HomeSeer to be restarted. There is no additional confirmation.</b></font>" & vbCrLf)
                        End If
                        didgo = True
                    End If
                    Dim js2 As New clsJQuery.jqButton("CLOSE_" & X, "CLOSE", PageName, True)
                    js2.enabled = False
                    stb.Append(js2.Build)
                    didgo = True

                    If didgo Then stb.Append("<br>" & vbCrLf & vbCrLf)

                    ' Scrolling Control
                    Dim jsr As New clsJQuery.jqScrollingRegion("ZWC_Func")
                    jsr.content = "Operational messages will appear here..."
                    stb.Append(jsr.Build & "<br>" & vbCrLf & vbCrLf)

                    If IsOK And (Not MyManageModeInProgress) And (MyManageModeGo) And ControllerOK() Then
                        ' we want to start, and ready to do so. 
                        ' Start the control function
                        MyManageModeGo = False
                        MyManageModeInProgress = True
                        ManageMode = MyManageMode   ' this is now the global local saying what we are doing
                        MyControllerFunc = New ControllerFunction
                        MyControllerFunc.APITarget = API
                        MyControllerFunc.Func = MyManageMode
                        MyControllerFunc.Start()
                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception in Manage Z-Wave Controller page - REFRESH the page to reset. See the log for the exception.")
                    Util.LogError("Exception in Manage Z-Wave Controller Page, op=" & MyManageMode.ToString & ", Ex=" & ex.Message)
                End Try


        End Select

        ' Reached by every branch that did not return early. For a mode that no Case matches, this
        ' returns the still-empty builder.
        Return stb.ToString
    End Function


End Class
End Namespace
