Imports System.Threading

Namespace HSPI_ZWave
''' <summary>
''' A remove (or replace) failed node run: each interface of the network is asked in turn, on a
''' thread of its own, until one removes the node. Status and StatusHistory tell the pages how
''' it goes; Complete or Error_Abort ends it.
''' </summary>
Friend Class RFNSObject
    ''' <summary>
    ''' Network serves two purposes: it supplies the interface list through GetStuff when no API was
    ''' given, and it clears a removed node's data in Run.
    ''' </summary>
    Private ReadOnly Network As clsZWNetwork_V3dot0
    Private ReadOnly API As ZWaveAPI
    ''' <summary>
    ''' This is the thread of the latest run, and Running reads it; each Start replaces it with a
    ''' new thread.
    ''' </summary>
    Private Worker As Thread
    ''' <summary>
    ''' ReplaceFailedNodeAbort sets this flag, and Run checks it only before asking the next
    ''' interface, so an interface already being asked finishes its wait first.
    ''' </summary>
    Private AbortRequested As Boolean
    ''' <summary>
    ''' Status holds only the latest message, while StatusHistory keeps every message with its time.
    ''' </summary>
    Friend Status As String = ""
    Friend StatusHistory As New List(Of String)
    Friend Complete As Boolean
    Friend Error_Abort As Boolean
    ''' <summary>
    ''' iTotal is the number of interfaces found when Run starts; iAttempted and iFail grow by one
    ''' per interface asked and per interface that failed or threw.
    ''' </summary>
    Friend iTotal As Integer
    Friend iAttempted As Integer
    Friend iFail As Integer

    ''' <summary>API, when given, is the only interface asked; else all of the network's.</summary>
    Friend Sub New(ByVal Net As clsZWNetwork_V3dot0, Optional ByVal Interface_API As ZWaveAPI = Nothing)
        Network = Net
        API = Interface_API
    End Sub

    Friend ReadOnly Property Running As Boolean
        Get
            ' This is False before any Start and once the worker thread has ended.
            Return Worker IsNot Nothing AndAlso Worker.IsAlive
        End Get
    End Property

    Private Sub SetStatus(ByVal s As String)
        Status = s
        ' Only the history list is locked; Status is a plain assignment that the pages read as it
        ' stands.
        SyncLock StatusHistory
            ' The time uses the 24-hour clock, for example "14:03:07 " followed by the message.
            StatusHistory.Add(Date.Now.ToString("HH:mm:ss") & " " & s)
        End SyncLock
    End Sub

    Friend Sub RemoveFailedNode(ByVal NodeID As Byte)
        ' Both entry points go through Start; the Replace flag is passed to the interface call and
        ' decides whether Run clears the node's local data.
        Start(NodeID, False)
    End Sub

    Friend Sub ReplaceFailedNode(ByVal NodeID As Byte)
        Start(NodeID, True)
    End Sub

    ''' <summary>Stops a replace that waits for the new node.</summary>
    Friend Sub ReplaceFailedNodeAbort()
        ' The flag is set before the terminate calls, so that when Run's current wait returns it
        ' stops instead of asking the next interface.
        AbortRequested = True
        ' Every candidate interface gets the terminate call because this method does not track
        ' which one is busy; an exception from one is logged and the rest are still called.
        Dim apis As List(Of ZWaveAPI) = Interfaces()
        For Each a As ZWaveAPI In apis
            Try
                a.Public_FUNC_ID_ZW_RemoveProtocolTerminate()
            Catch ex As Exception
                LogDebug("Replace failed node abort: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' This builds a new list on each call: only the given API if there is one, otherwise the
    ''' network's interfaces in their stored order (main first) with empty slots skipped, or an
    ''' empty list when the network or its interface list is missing.
    ''' </summary>
    Private Function Interfaces() As List(Of ZWaveAPI)
        Dim l As New List(Of ZWaveAPI)
        If API IsNot Nothing Then
            l.Add(API)
        ElseIf Network IsNot Nothing AndAlso Network.GetStuff IsNot Nothing Then
            Dim s As clsZWDataManager.clsZWStuff = Network.GetStuff
            ' IFace_Count_MinusOne is -1 for an empty list, so the loop body never runs.
            For i As Integer = 0 To s.IFace_Count_MinusOne
                If s.IFace_Get_ByIndex(i) IsNot Nothing Then l.Add(s.IFace_Get_ByIndex(i))
            Next
        End If
        Return l
    End Function

    Private Sub Start(ByVal NodeID As Byte, ByVal Replace As Boolean)
        ' These flags are cleared before the thread starts, so the pages do not read the previous
        ' run's result as this run's.
        Complete = False
        Error_Abort = False
        AbortRequested = False
        ' A background thread does not keep the process alive at shutdown; the lambda captures
        ' NodeID and Replace for Run.
        Worker = New Thread(Sub() Run(NodeID, Replace)) With {.IsBackground = True, .Name = "RemoveFailedNode"}
        Worker.Start()
    End Sub

    Private Sub Run(ByVal NodeID As Byte, ByVal Replace As Boolean)
        Dim apis As List(Of ZWaveAPI) = Interfaces()
        iTotal = apis.Count
        ' With no interface, the run ends at once with Error_Abort and nothing is attempted.
        If iTotal = 0 Then
            SetStatus("There is no interface to remove node " & NodeID.ToString & " with.")
            Error_Abort = True
            Exit Sub
        End If
        Dim What As String = If(Replace, "replace", "remove")
        For Each a As ZWaveAPI In apis
            If AbortRequested Then Exit For
            iAttempted += 1
            SetStatus("Asking interface " & a.gFriendlyName & " to " & What & " failed node " & NodeID.ToString & "...")
            Try
                ' The returned key names the response frame; WaitForFinish blocks this worker
                ' thread until the interface is done with it, and Response(key) then reads the
                ' result.
                Dim key As ZW_ConstantsEnums.ZW_Response_Frame_Keys = a.Public_FUNC_ID_ZW_RemoveFailedNode(NodeID, True, False, Replace)
                a.WaitForFinish(key, "RFNSObject", True, False)
                Dim r As Response_Frame_Object = a.Response(key)
                ' Success needs a frame that is complete, not aborted, and reports either removal
                ' or replace done; any other outcome, including no frame, counts as a failure and
                ' the loop moves to the next interface.
                If r IsNot Nothing AndAlso r.Complete AndAlso Not r.Error_Abort AndAlso
                   (r.StatusReturn.REMOVE_FAILED_NODE_Status = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REMOVED OrElse
                    r.StatusReturn.REMOVE_FAILED_NODE_Status = ZW_ControllerConst.REMOVE_FAILED_NODE_Status.ZW_FAILED_NODE_REPLACE_DONE) Then
                    ' Only a removal clears local data: the interface's root for the node is
                    ' marked as not existing and the network forgets the node's data; a replace
                    ' leaves both as they are.
                    If Not Replace Then
                        If a.LocalRoot(NodeID) IsNot Nothing Then a.LocalRoot(NodeID).Exists = False
                        If Network IsNot Nothing Then Network.NodeRemovedCheckData(NodeID)
                    End If
                    SetStatus("Node " & NodeID.ToString & " was " & If(Replace, "replaced", "removed") & " by interface " & a.gFriendlyName & ".")
                    Complete = True
                    ' Leaving here skips the final failure status, so Complete and Error_Abort are
                    ' never both set by one run.
                    Exit Sub
                End If
                iFail += 1
                ' When a frame exists, its status name is appended, for example
                ' "(ZW_FAILED_NODE_REMOVED)" would never appear here but any other status would.
                SetStatus("Interface " & a.gFriendlyName & " could not " & What & " node " & NodeID.ToString &
                          If(r Is Nothing, ".", " (" & r.StatusReturn.REMOVE_FAILED_NODE_Status.ToString & ")."))
            Catch ex As Exception
                ' An exception from one interface counts as a failure, and the loop goes on to the
                ' next.
                iFail += 1
                SetStatus("Error asking interface " & a.gFriendlyName & ": " & ex.Message)
            End Try
        Next
        ' This is reached when every interface failed or an abort stopped the loop; either way the
        ' run ends with Error_Abort.
        SetStatus("Failed node " & NodeID.ToString & " was not " & If(Replace, "replaced", "removed") & ".")
        Error_Abort = True
    End Sub
End Class

''' <summary>A full rescan of one device's node, on a thread of its own.</summary>
Friend Class clsRescanObject
    Friend Enum eStatus
        Not_Started = 0
        Running = 1
        Finished_OK = 2
        Finished_Error = 3
    End Enum

    Private ReadOnly Network As clsZWNetwork_V3dot0
    Private ReadOnly Device As clsZWaveDevice
    Private Worker As Thread
    Friend Status As eStatus = eStatus.Not_Started

    Friend Sub New(ByVal Net As clsZWNetwork_V3dot0, ByVal zd As clsZWaveDevice)
        Network = Net
        Device = zd
    End Sub

    Friend Sub Start()
        ' Without a network, its clsZwave or a device, no thread is started and Status is left
        ' unchanged (Not_Started for a new object).
        If Network Is Nothing OrElse Network.gZWave Is Nothing OrElse Device Is Nothing Then Exit Sub
        Status = eStatus.Running
        Worker = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "Rescan"}
        Worker.Start()
    End Sub

    Private Sub Run()
        Try
            ' This runs a full sync limited to this one device and blocks the worker until it
            ' returns; any exception ends the run in Finished_Error.
            Network.gZWave.Devices_00_Start(False, Nothing, ZW_ConstantsEnums.SyncType.Full, Device)
            Status = eStatus.Finished_OK
        Catch ex As ThreadAbortException
            ' An abort through Abort lands here and is marked as an error without being logged.
            Status = eStatus.Finished_Error
        Catch ex As Exception
            LogError("Rescan of " & Util.DeviceName(Device) & " failed: " & ex.Message)
            Status = eStatus.Finished_Error
        End Try
    End Sub

    Friend Sub Abort()
        ' Abort acts only on a live thread; once Run has ended, it does nothing.
        If Worker IsNot Nothing AndAlso Worker.IsAlive Then Worker.Abort()
    End Sub
End Class

''' <summary>A device control to run later (a delayed scene action), and whether it has run.</summary>
Friend Class DelayedExecute_Obj
    Friend CC As HomeSeerAPI.CAPI.CAPIControl
    ''' <summary>
    ''' RunAt is when the control is due; Done marks that it has been run.
    ''' </summary>
    Friend RunAt As Date
    Friend Done As Boolean
End Class

''' <summary>The settings of a "Z-Wave Scene Activated" trigger: the network, the scene and its event.</summary>
<Serializable()> Friend Class EvTrig_ZWAVE
    Friend HomeID As String
    Friend SceneID As Byte
    Friend TriggerUID As Integer
    Friend evRef As Integer
    Friend Unique As String = ""
End Class
End Namespace
