' Serves HomeSeer's plug-in calls for web pages, HomeSeer events, device polling, batched device
' commands and shutdown. Page GET and POST requests are routed by page name to whichever of five
' page objects exists. Device configuration changes and poll requests look up the Z-Wave device
' through DM and pass the work to that device's API object. Batched commands are grouped by their
' API's Unique value, and each group runs in one call. A background thread reloads the plug-in's
' event actions from HomeSeer into a synchronized sorted list, waiting on an AutoResetEvent for up
' to five minutes between loads.
Imports System.Collections.Generic

Imports System.Data.SQLite
Imports System.Threading
Imports HomeSeerAPI
Imports System.Linq
Imports HSCF
Imports HSCF.Communication.ScsServices.Service



Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' Gives no content; pages are produced by GetPagePlugin and PostBackProc below.
    ''' </summary>
    Public Function GenPage(ByVal link As String) As String Implements IPlugInAPI.GenPage
        Return ""
    End Function

    Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        Return ""
    End Function

    ''' <summary>
    ''' Each page object is tested in turn, and a Nothing object is skipped. A request that arrives
    ''' before a page is created, or after it failed, falls through to the error text. The first
    ''' name match wins, so a name shared by two pages goes to the earlier one.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin
        If Not ConfigPage Is Nothing AndAlso pageName = ConfigPage.PageName Then
            Return ConfigPage.GetPagePlugin(pageName, user, userRights, queryString)
        End If
        If Not ControllerPage Is Nothing AndAlso pageName = ControllerPage.PageName Then
            Return ControllerPage.GetPagePlugin(pageName, user, userRights, queryString)
        End If
        If Not ZWhoPage Is Nothing AndAlso pageName = ZWhoPage.PageName Then
            Return ZWhoPage.GetPagePlugin(pageName, user, userRights, queryString)
        End If
        If Not ScenesPage Is Nothing AndAlso pageName = ScenesPage.PageName Then
            Return ScenesPage.GetPagePlugin(pageName, user, userRights, queryString)
        End If
        If Not LockPage Is Nothing AndAlso pageName = LockPage.PageName Then
            Return LockPage.GetPagePlugin(pageName, user, userRights, queryString)
        End If
        Return "Error, " & pageName & " (GET) is invalid for this plug-in, has not been initialized yet, or has terminated in an error."
    End Function

    ''' <summary>
    ''' Routes the same way as GetPagePlugin, but ControllerPage is tested before ConfigPage. Any
    ''' exception from a page handler is returned to the caller as text instead of being thrown.
    ''' </summary>
    Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements HomeSeerAPI.IPlugInAPI.PostBackProc

        Try
            If Not ControllerPage Is Nothing AndAlso pageName = ControllerPage.PageName Then Return ControllerPage.postBackProc(pageName, data, user, userRights)
            If Not ConfigPage Is Nothing AndAlso pageName = ConfigPage.PageName Then Return ConfigPage.postBackProc(pageName, data, user, userRights)
            If Not ZWhoPage Is Nothing AndAlso pageName = ZWhoPage.PageName Then Return ZWhoPage.postBackProc(pageName, data, user, userRights)
            If Not ScenesPage Is Nothing AndAlso pageName = ScenesPage.PageName Then Return ScenesPage.postBackProc(pageName, data, user, userRights)
            If Not LockPage Is Nothing AndAlso pageName = LockPage.PageName Then Return LockPage.postBackProc(pageName, data, user, userRights)
            Return "Error, " & pageName & " (POST) is invalid for this plug-in, has not been initialized yet, or has terminated in an error."
        Catch ex As Exception
            Return "Exception in PostBackProc of Z-Wave:=" & ex.Message
        End Try
    End Function

    Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        If parms Is Nothing Then Exit Sub

        Dim iRef As Integer
        Dim data As String = ""
        Dim dataType As Integer
        Dim dv As clsZWaveDevice = Nothing

        ' Settings are reloaded on SETUP_CHANGE. The method then continues, but only CONFIG_CHANGE
        ' does any further work.
        If EventType = HomeSeerAPI.Enums.HSEvent.SETUP_CHANGE Then GetSettings()

        If EventType = HomeSeerAPI.Enums.HSEvent.CONFIG_CHANGE Then
            ' Entries 1, 3 and 4 of parms are read below, so a shorter array is ignored.
            If parms.Length < 5 Then Exit Sub

            Try
                ' only device configuration changes are of interest
                Dim ref As Integer
                ref = Convert.ToInt32(parms(1))
                ' Processing stops unless parms(1) converts to zero.
                If ref <> 0 Then Exit Sub

                Try
                    ' A type that cannot be converted becomes -1 and is used only in the debug log
                    ' line.
                    dataType = Convert.ToInt32(parms(4))
                Catch ex As Exception
                    dataType = -1
                End Try

                ' parms(3) is taken as the device reference. parms(5) is optional change text and
                ' stays empty when it is absent or Nothing.
                iRef = Convert.ToInt32(parms(3))
                If parms.Length > 5 Then
                    If parms(5) IsNot Nothing Then data = parms(5).ToString
                End If

                ' References below 1 cannot name a device, so they end the call before any lookup.
                If iRef < 1 Then Exit Sub

                Try
                    dv = DM.Device_Get(iRef)
                Catch ex As Exception
                    dv = Nothing
                End Try

                ' A device without an API object has nothing to run Check_Devices on.
                If dv Is Nothing OrElse dv.API Is Nothing Then Exit Sub

                If gDebugLog Then LogDebug("HomeSeer reports a change for " & DeviceName(dv) & " of: " & data & " (Type=" & dataType.ToString & ")")

                ' We process the Check_Devices procedure in a ThreadPool thread.
                Try
                    ' Check_Devices gets dv.API as its state argument and runs on a pool thread,
                    ' so HSEvent returns without waiting for it. A failure to queue it is only
                    ' logged.
                    ThreadPool.QueueUserWorkItem(AddressOf dv.API.Check_Devices, dv.API)
                Catch ex As Exception
                    LogError("Failed to launch Check_Devices procedure from InitProc: " & ex.Message)
                End Try

                Try
                    ' Drops the entry held for this reference in HSDevState. A failed removal is
                    ' ignored.
                    HSDevState.Remove(iRef)
                Catch ex As Exception
                End Try

            Catch ex As Exception
                ' Any conversion failure, such as a non-numeric parms(1) or parms(3), ends up here
                ' and is logged only in debug mode.
                If gDebugLog Then LogDebug("Exception in HSEvent: " & ex.Message)

            End Try
        End If

    End Sub

    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        Return gInterfaceStatus
    End Function

    ''' <summary>
    ''' Interface to Z-Wave API RequestNodeLevel method
    ''' </summary>
    ''' <param name="dvref"></param>
    ''' <returns>HomeSeerAPI.IPlugInAPI.PollResultInfo</returns>
    ''' <remarks></remarks>
    Public Function PollDevice(ByVal dvref As Integer) As HomeSeerAPI.IPlugInAPI.PollResultInfo Implements HomeSeerAPI.IPlugInAPI.PollDevice

        Dim pollResults As New HomeSeerAPI.IPlugInAPI.PollResultInfo()
        pollResults.Result = IPlugInAPI.enumPollResult.Error_No_Support

        Dim dv As clsZWaveDevice = Nothing

        Try
            dv = DM.Device_Get(dvref)
        Catch ex As Exception
            dv = Nothing
        End Try

        ' The checks run in order. A missing device, an invalid node or a missing HomeSeer device
        ' gives Device_not_found, and a non-Z-Wave interface gives Not_implemented.
        If dv Is Nothing Then
            pollResults.Result = IPlugInAPI.enumPollResult.Device_not_found
            Return pollResults
        End If

        If InvalidNode(dv.Node_ID) Then
            pollResults.Result = IPlugInAPI.enumPollResult.Device_not_found
            Return pollResults
        End If

        If dv.HSDV Is Nothing Then
            pollResults.Result = IPlugInAPI.enumPollResult.Device_not_found
            Return pollResults
        End If

        If dv.HSDV.Interface(hs) <> "Z-Wave" Then
            pollResults.Result = IPlugInAPI.enumPollResult.Not_implemented
            Return pollResults
        End If

        ' A parent root device returns OK at once, without any request to the node.
        If dv.HSDV.Relationship(hs) = Enums.eRelationship.Parent_Root Then
            ' Root devices are not polled
            Return New IPlugInAPI.PollResultInfo() With {.Result = IPlugInAPI.enumPollResult.OK}
        End If
        Dim nw As clsZWNetwork_V3dot0 = Nothing
        Try
            ' The poll goes ahead only if the device's HomeIDRaw resolves to a known network.
            ' Otherwise the result is Error_Report_Status.
            nw = DM.Network_Get(dv.HomeIDRaw)

        Catch ex As Exception
            nw = Nothing

        End Try

        If nw Is Nothing Then
            pollResults.Result = IPlugInAPI.enumPollResult.Error_Report_Status
            Return pollResults
        End If

        Try

            ' The result comes straight from Request_Node_Level. Any exception it throws is turned
            ' into Error_Report_Status.
            Return dv.API.Request_Node_Level(dv, False, False)

        Catch ex As Exception
            pollResults.Result = IPlugInAPI.enumPollResult.Error_Report_Status
            Return pollResults

        End Try

    End Function

    Public Function RaisesGenericCallbacks() As Boolean Implements HomeSeerAPI.IPlugInAPI.RaisesGenericCallbacks
        Return False
    End Function

    Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements HomeSeerAPI.IPlugInAPI.Search ' Deprecated Function, only included for interface compatibility
        ' always contains one empty item
        Dim srs(0) As HomeSeerAPI.SearchReturn
        ' The deprecated search returns a one-element array with a default SearchReturn, not an
        ' empty array.
        srs(0) = New HomeSeerAPI.SearchReturn()

        Return srs
    End Function


    Public Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements HomeSeerAPI.IPlugInAPI.SpeakIn ' Deprecated Function, only for interface compatibility

    End Sub

    ''' <summary>
    ''' Splits one batch of controls into one command list per API object, so each API receives its
    ''' own devices' commands together.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti

        If colSend Is Nothing OrElse colSend.Count < 1 Then Exit Sub

        ' Step 1, use the Device ref of the command CAPIControl to determine the Unique of the network 
        ' Step 2, if the Unique is not in the list, insert the command control into a new list and add
        ' if it is, add the CAPIControl to the list at the Unique element.

        Dim dv As clsZWaveDevice = Nothing
        ' The list is keyed by dv.API.Unique, so groups execute in key order rather than input
        ' order. Within a group, controls keep their input order.
        Dim colDevGroup As New SortedList

        Dim slist As SetIOMultiExec = Nothing

        For Each ctrl As CAPI.CAPIControl In colSend

            ' A Nothing control, or one whose Ref does not resolve to a device with an API, is
            ' dropped without a log entry.
            If ctrl Is Nothing Then Continue For ' like next

            Try
                dv = DM.Device_Get(ctrl.Ref)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing OrElse dv.API Is Nothing Then Continue For ' like next

            ' column sort into package devices
            If colDevGroup.ContainsKey(dv.API.Unique) Then
                slist = CType(colDevGroup(dv.API.Unique), SetIOMultiExec)
            Else
                slist = New SetIOMultiExec
                slist.col = New List(Of CAPI.CAPIControl)
                slist.API = dv.API
            End If
            Try
                slist.col.Add(ctrl)
            Catch ex As Exception
            End Try
            ' The group is stored back under its key on both paths, so the list entry is slist
            ' after each control is added.
            If colDevGroup.ContainsKey(dv.API.Unique) Then
                colDevGroup(dv.API.Unique) = slist
            Else
                colDevGroup.Add(dv.API.Unique, slist)
            End If

        Next

        If colDevGroup IsNot Nothing AndAlso colDevGroup.Count > 0 Then

            ' Example: controls for refs A and B on an API with Unique U1, and C on U2, give two
            ' Exec_ZWave calls: U1 with [A, B] and U2 with [C].
            For ix As Integer = 0 To colDevGroup.Count - 1

                slist = CType(colDevGroup.GetByIndex(ix), SetIOMultiExec)

                If slist.col Is Nothing Then Continue For
                If slist.col.Count < 1 Then Continue For

                slist.API.Exec_ZWave(slist.col)

            Next ix

        End If

    End Sub

    ''' <summary>
    ''' The shutdown flag is set first, then device data and configuration are saved, then
    ''' interfaces shut down, and ForceDisconnect is set last. A failure in one step is caught, so
    ''' the later steps still run.
    ''' </summary>
    Public Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO

        bShutDown_ShutdownIO = True

        Try
            ' The return value of SaveAllDevicePeds is written to the debug log.
            Dim st As String = $"PED save {Util.SaveAllDevicePeds(True)}"

            LogDebug(st)
        Catch ex As Exception
            Dim sEx As String = $"Error resaving PED : {ex.Message}"
            LogDebug(sEx)
        End Try

        Try
            SaveConfigDBReal(DBDoWhat.SaveEverything)
        Catch ex As Exception
        End Try

        Try
            ShutDownAllInterfaces(True)

        Catch ex As Exception
        End Try

        ForceDisconnect = True


    End Sub

    ''' <summary>
    ''' Reports the SupportsDeviceConfigPage setting rather than a fixed value.
    ''' </summary>
    Public Function SupportsConfigDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDevice
        ' has device config page
        Return SupportsDeviceConfigPage
    End Function

    Public Function SupportsConfigDeviceAll() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsAddDevice
        Return False
    End Function

#Region "ActionList interface"

    ''' <summary>
    ''' A thread is started only when none exists or the previous one has ended, so repeated calls
    ''' do not create duplicate updaters. The event is created signaled, so the first WaitOne on it
    ''' returns immediately.
    ''' </summary>
    Friend Sub UpdateActionsList_Start()
        ' init actions list

        Dim trd_needs_started As Boolean = False

        If UpdateActionsList_Thread Is Nothing Then
            trd_needs_started = True
        Else
            If UpdateActionsList_Thread.IsAlive = False Then trd_needs_started = True

        End If

        If UpdateActionsList_ARE Is Nothing Then
            UpdateActionsList_ARE = New AutoResetEvent(True)
        End If

        If trd_needs_started Then
            UpdateActionsList_Thread = New Thread(AddressOf UpdateActionsList_Proc)
            UpdateActionsList_Thread.Name = "Z-Wave_Actions_List_Updater"
            UpdateActionsList_Thread.Start()
        End If

    End Sub

    ''' <summary>
    ''' The loop never exits normally. It ends only when an exception, including a thread abort,
    ''' leaves it.
    ''' </summary>
    Friend Sub UpdateActionsList_Proc()
        ' is executed in a thread.

        ' This is a generic course of reloading the complete actions list.

        Try
            Do
                ' While InUpdateActionsList is set, the loop checks again each second instead of
                ' loading.
                If InUpdateActionsList Then
                    ' can occur on slower hardware or if the are repetitive calls from HomeSeer to this function
                    ' (which should not happen). If so wait and try again.
                    UpdateActionsList_ARE.WaitOne(1000, True)
                Else
                    Dim list() As IPlugInAPI.strTrigActInfo
                    Dim act_key As String = ""
                    Dim list_ok As Boolean = True

                    Try
                        ' A failed call keeps the list from the previous load until the next
                        ' reload.
                        list = callback.GetActions("Z-Wave")
                    Catch ex As Exception
                        list = Nothing
                        list_ok = False
                    End Try


                    ' Created on first use. colActs_Sync is the underlying list, and colActs is
                    ' its thread-safe wrapper used everywhere else.
                    If colActs Is Nothing Then
                        colActs_Sync = New SortedList
                        colActs = SortedList.Synchronized(colActs_Sync)
                    End If
                    SyncLock colActs.SyncRoot
                        ' Readers wait until the loop below has rebuilt the list.
                        If list_ok Then colActs.Clear()

                        If list IsNot Nothing AndAlso list.Count > 0 Then

                            For Each act As IPlugInAPI.strTrigActInfo In list
                                ' Example: evRef 12, TANumber 1 and UID 3 give the key "K12_1_3".
                                ' A repeated key replaces the earlier entry, so the last one in
                                ' the list wins.
                                act_key = "K" & act.evRef.ToString & "_" & act.TANumber.ToString & "_" & act.UID.ToString
                                Try
                                    If colActs.ContainsKey(act_key) Then colActs.Remove(act_key)
                                Catch ex As Exception
                                End Try
                                Try
                                    colActs.Add(act_key, act)
                                Catch ex As Exception
                                End Try
                            Next

                        End If
                    End SyncLock

                    ' The count is written to the HomeSeer log after the first load only.
                    If UpdateActionsList_FirstTime = False Then
                        hs.WriteLog("Z-Wave", colActs.Count.ToString & " event actions were loaded from HomeSeer.")
                        UpdateActionsList_FirstTime = True
                    End If

                    ' ActionsListTime records when the last load finished. The thread then sleeps
                    ' up to 300000 ms (five minutes), or less if the event is set.
                    ActionsListTime = Date.Now
                    InUpdateActionsList = False

                    UpdateActionsList_ARE.WaitOne(300000, True)
                End If
            Loop

        Catch exta As ThreadAbortException
            InUpdateActionsList = False

        Catch ex As Exception
            InUpdateActionsList = False

        End Try

    End Sub

    ''' <summary>
    ''' Reports a fixed count of one action type.
    ''' </summary>
    Public Function ActionCount() As Integer Implements HomeSeerAPI.IPlugInAPI.ActionCount
        Return 1
    End Function

    ''' <summary>
    ''' Holds the advanced-mode value HomeSeer sets, in mvarActionAdvanced, and returns it
    ''' unchanged.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements HomeSeerAPI.IPlugInAPI.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(ByVal Value As Boolean)
            mvarActionAdvanced = Value
        End Set
    End Property

#End Region

End Class

End Namespace
