' Exposes script and JSON entry points that read and write Z-Wave device configuration parameters
' and run controller functions on a chosen interface. Most methods first resolve a target.
' Configuration_Set and Configuration_Get find a network by HomeID, or the single network when
' none is given, then the node's root device, and check its API and App layers before sending a
' command. The other methods look up an Interface_INI_Data in the shared gInterfaceSettings list
' by the trimmed, upper-cased interface key. Results come back as ConfigResult values, as integers
' with -1 or other codes on failure, or as small JSON strings with a Response field.
Option Strict On
Option Explicit On

Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Threading

Imports HSZ = HSPI_ZWave
Imports ZW = HSPI_ZWave
Imports ZWN = HSPI_ZWave.clsZWNetwork_V3dot0

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService

    Implements HomeSeerAPI.IPlugInAPI

#Region "Command Line..."
    ''' <summary>
    ''' Web page handler objects held by the plug-in instance; SettingsPage is reached through
    ''' Client.plugin below to read stored lock code data.
    ''' </summary>
    Friend ControllerPage As ControllersWebPage
    Friend ConfigPage As ConfigWebPage
    Friend ZWhoPage As ZWhoWebPage
    Friend ScenesPage As ScenesWebPage
    Friend LockPage As LockPinCodesPage
    Friend AssPage As WebCode_Associations
    Friend SettingsPage As WebCode_Settings

    ''' <summary>
    ''' We use this to decide if we want to show the Firmware Update progress in the WebUI
    ''' </summary>
    ''' <remarks></remarks>
    Friend FirmwareUpdateInProgress As Boolean

    ''' <summary>
    ''' Success flag of the most recent Configuration_Get, exposed read-only through
    ''' Configuration_Get_Result.
    ''' </summary>
    Private mvarConfiguration_Get_Result As Boolean

    Public Shared AbortInterfaceRetry As Boolean
    Friend Shared FunctionMessageNodeID As Integer
    Private AuditRef As Integer
    Private NodeSettingsRef As Integer
    Private NodeAssocRef As Integer
    Private NodeFirmwareUpdateRef As Integer
    Friend Shared ReturnMeTo As CDReturnTo
    Friend SPIF As clsSmallProcInterfaceReassign
    Friend zdFunction As clsZWaveDevice
    ''' <summary>
    ''' Remove-failed-node worker started by ZwaveFunctionRemoveNode; it is kept so a second request
    ''' is refused while its Running flag is set.
    ''' </summary>
    Friend RemoveFailedNodeObjectFromJSON As RFNSObject
    Private UpdateActionsList_Thread As System.Threading.Thread
    Friend Shared UpdateActionsList_ARE As System.Threading.AutoResetEvent
    Private mvarActionAdvanced As Boolean
    Private UpdateTriggerList_Thread As System.Threading.Thread
    Friend Shared UpdateTriggerList_ARE As System.Threading.AutoResetEvent
    Private Shared gInterfaceSettings_Sync As SortedList = Nothing
    ''' <summary>
    ''' Interfaces keyed by a unique string; every lookup below indexes it with Trim.ToUpper of the
    ''' caller's key, so an entry is found only if it is stored under the upper-case form.
    ''' </summary>
    Friend Shared gInterfaceSettings As SortedList = Nothing
    ''' <summary>
    ''' Shared backing flag for both bShutDown and bShutDown_ShutdownIO.
    ''' </summary>
    Friend Shared mvarShutDown As Boolean = False
    Friend Shared ConfigDeviceMessage As String = ""
    Friend Shared FunctionMessage As String = ""
    Friend Shared ConfigDeviceFunction As eConfigDeviceFunction = eConfigDeviceFunction.Nada
    Friend Shared RemoveFailedNodeObject As RFNSObject = Nothing
    Friend Shared RescanObject As clsRescanObject = Nothing
    Friend Shared RescanStarted As Date = Date.MinValue
    Friend Shared IsTestConnectivityRunning As Boolean = False
    Friend Shared IsOptimizeRunning As Boolean = False
    Friend Shared IsOptimizeSuccessful As Boolean = False
    Friend Shared IsTestConnectivitySuccessful As Boolean = False
    Friend Shared ActionsListTime As Date = Date.MinValue
    Friend Shared TriggerListTime As Date = Date.MinValue

    ''' <summary>
    ''' Sets the shutdown flag without calling ShutdownIO, unlike the bShutDown setter.
    ''' </summary>
    Public WriteOnly Property bShutDown_ShutdownIO As Boolean
        Set(value As Boolean)
            mvarShutDown = value
        End Set
    End Property

    Public Property bShutDown As Boolean
        Get
            Return mvarShutDown
        End Get
        Set(value As Boolean)
            'Grab the changed value
            Dim tempVal As Boolean = mvarShutDown
            ' The old value is captured before the write so the check below can detect a real
            ' False-to-True change.
            mvarShutDown = value

            ' ShutdownIO runs only on a transition to True, so setting True again does not repeat
            ' it; any exception it throws is swallowed, so the setter never throws.
            If value = True AndAlso tempVal <> value Then
                'The value has changed.  Shut down the IO
                Try
                    ShutdownIO()
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    ReadOnly Property HSOwned As String
        Get
            Return "HSENC2Rxp3Yf8IlqN8485NA/mwPw=="
        End Get
    End Property

    Public Function Version() As String
        ' Reports the plug-in assembly's version as a dotted string.
        Return My.Application.Info.Version.ToString
    End Function

    ''' <summary>
    ''' Writes one configuration parameter to a node. Returns Success when the device reply is
    ''' empty, Queued when the command failed but the node is not listening and the command was
    ''' stored for its wake-up, and Failed in every other case, each failure path logging its own
    ''' warning.
    ''' </summary>
    Public Function Configuration_Set(ByVal HomeID As String, ByVal NodeID As Byte, ByVal Param As Byte, ByVal Size As Byte, ByVal Value As Integer) As ConfigResult

        Dim dow_result As ConfigResult = ConfigResult.Unknown

        Dim network As clsZWNetwork_V3dot0 = Nothing
        Dim DeviceTree As clsZWaveDevice = Nothing

        Try
            'Get the Network
            If HomeID IsNot Nothing AndAlso Not String.IsNullOrEmpty(HomeID.Trim) Then
                ' Network_Get_30 is tried with the HomeID as given; if it finds nothing, each
                ' network's HomeID is converted with GetFriendly and compared trimmed and
                ' case-insensitively, so text differing only in case or surrounding spaces still
                ' matches.
                network = DM.Network_Get_30(HomeID)
                If network Is Nothing Then
                    Dim networks() As clsZWNetwork_V3dot0 = Nothing
                    networks = DM.Network_Get_All
                    If networks IsNot Nothing AndAlso networks.Length > 0 Then
                        Dim this_homeid_str As String = ""
                        For Each this_network As clsZWNetwork_V3dot0 In networks
                            If this_network Is Nothing Then Continue For

                            this_homeid_str = DM.GetFriendly(this_network.HomeID)

                            If this_homeid_str Is Nothing Then Continue For

                            If String.IsNullOrEmpty(this_homeid_str.Trim) Then Continue For

                            If this_homeid_str.Trim.ToLower() = HomeID.Trim.ToLower() Then
                                'match
                                network = this_network
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                ' Without a HomeID the target is unambiguous only when at most one network exists;
                ' with two or more the call fails rather than choosing one.
                If DM.Network_Count() > 1 Then
                    Dim mesg As String = "SCRIPT: Configuration_Set called, HomeID was not provided (" & NodeID.ToString & ")"
                    Util.LogWarning(mesg, Nothing, "")
                    Return ConfigResult.Failed
                End If
                network = DM.Network_Get_One
            End If

            If network Is Nothing Then
                ' Replaced only so the log line shows readable text instead of an empty
                ' concatenation.
                If HomeID Is Nothing Then HomeID = "(null)"
                Dim mesg As String = "SCRIPT: Configuration_Set called, HomeID network was not found (" & HomeID & ")"
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If

            'Make sure the gZwave interface is instanced.
            If network.gZWave Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, Network for " & network.HomeID & " is not initialized."
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If
        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Set called, exception getting Network:" & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            Return ConfigResult.Failed
        End Try

        Try

            'Check node id
            If ZWave_Utils.InvalidNode(NodeID) Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, NodeID was invalid (" & NodeID.ToString & ")"
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If

            'Get the root device
            DeviceTree = network.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            If DeviceTree Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, root device for NodeID " & NodeID.ToString & " on network " & network.HomeID & " was not found."
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If

            'Check to make sure that the Z-Wave interface has been instanced
            If DeviceTree.API(Nothing) Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not valid."
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If

            'check to see if the API has been configured
            If Not DeviceTree.API(Nothing).InitFull Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not fully initialized."
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If

            'Check the device tree root device and see if it has an interface instantiated
            If DeviceTree.API(Nothing).App Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Set called, application interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not initialized."
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If
        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Set called, exception getting root device for node " & NodeID.ToString & " := " & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            Return ConfigResult.Failed
        End Try

        ' Size 0 is passed through to the device to request the parameter's default; 1, 2 and 4
        ' are the accepted byte widths; any other size, e.g. 3, fails before anything is sent.
        Select Case Size
            Case 0
                'We want to reset this to default
            Case 1, 2, 4
                'Good values for Size...
            Case Else
                Dim mesg As String = "SCRIPT: Configuration_Set called with an invalid Size parameter: " & Size.ToString
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
        End Select

        Try
            Dim this_return As String = ""

            ' The command reports success with an empty or whitespace string; a Nothing reply is
            ' turned into error text so it takes the failure branch below.
            this_return = DeviceTree.API(Nothing).App.CONFIGURATION_CONFIGURATION_SET(DeviceTree, Param, Value, Size)

            If this_return Is Nothing Then this_return = "ERROR: Null return from procedure call."
            If String.IsNullOrEmpty(this_return.Trim) Then
                Return ConfigResult.Success
            Else
                ' Listening state is checked only after a failure: a node that is not listening
                ' gets a CONFIG_COMMAND item with the same parameter, value and size on its root's
                ' wake-up queue, which is created here if missing, and the call answers Queued; a
                ' listening node's failure is logged and returns Failed.
                If DeviceTree.API(Nothing).IsListening(DeviceTree.Node_ID) = False Then
                    'We do not appear to be a listening node, so we will queue this command up.

                    'if the wakeup queue is nothing then initialize it so this can work
                    If DeviceTree.ZWRoot.WakeUp_CQ Is Nothing Then
                        DeviceTree.ZWRoot.WakeUp_CQ = New Queue
                    End If

                    Dim wakeupitem As New clsWakeUp_Queue_Item
                    wakeupitem.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    wakeupitem.config_number = Param
                    wakeupitem.config_value = Value
                    wakeupitem.config_size = Size

                    DeviceTree.ZWRoot.WakeUp_CQ.Enqueue(wakeupitem)

                    Return ConfigResult.Queued
                End If
                Dim mesg As String = "SCRIPT: Configuration_Set called, error returned = " & this_return
                Util.LogWarning(mesg, Nothing, "")
                Return ConfigResult.Failed
            End If
        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Set called, exception calling configuration set command:= " & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            Return ConfigResult.Failed
        End Try

    End Function

    ''' <summary>
    ''' Read right after Configuration_Get, because the Integer it returns does not by itself say
    ''' whether the device answered.
    ''' </summary>
    Public ReadOnly Property Configuration_Get_Result As Boolean
        Get
            Return mvarConfiguration_Get_Result
        End Get
    End Property
    ''' <summary>
    ''' Reads one configuration parameter and returns its value, or -1 on any failure before or
    ''' during the request. Unlike Configuration_Set, an unknown HomeID is not retried against the
    ''' friendly HomeID form, so the string must be one Network_Get_30 accepts.
    ''' </summary>
    Public Function Configuration_Get(ByVal HomeID As String, ByVal NodeID As Byte, ByVal Param As Byte) As Integer

        Dim dow_result As ConfigResult = ConfigResult.Unknown

        Dim network As clsZWNetwork_V3dot0 = Nothing
        Dim DeviceTree As clsZWaveDevice = Nothing

        ' Cleared first so a True left by an earlier call never survives an early return from this
        ' one.
        mvarConfiguration_Get_Result = False

        Try
            'Get the Network
            If HomeID IsNot Nothing AndAlso Not String.IsNullOrEmpty(HomeID.Trim) Then
                network = DM.Network_Get_30(HomeID)
            Else
                If DM.Network_Count() > 1 Then
                    Dim mesg As String = "SCRIPT: Configuration_Get called, HomeID was not provided (" & NodeID.ToString & ")"
                    Util.LogWarning(mesg, Nothing, "")
                    mvarConfiguration_Get_Result = False
                    Return -1
                End If
                network = DM.Network_Get_One
            End If

            If network Is Nothing Then
                If HomeID Is Nothing Then HomeID = "(null)"
                Dim mesg As String = "SCRIPT: Configuration_Get called, HomeID network was not found (" & HomeID & ")"
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

            'Make sure the gZwave interface is instanced.
            If network.gZWave Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, Network for " & network.HomeID & " is not initialized."
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If
        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Get called, exception getting Network:" & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            mvarConfiguration_Get_Result = False
            Return -1
        End Try

        Try
            'Check node id
            If ZWave_Utils.InvalidNode(NodeID) Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, NodeID was invalid (" & NodeID.ToString & ")"
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

            'Get the root device
            DeviceTree = network.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            If DeviceTree Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, root device for NodeID " & NodeID.ToString & " on network " & network.HomeID & " was not found."
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

            'Check to make sure that the Z-Wave interface has been instanced
            If DeviceTree.API(Nothing) Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not valid."
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

            'check to see if the API has been configured
            If Not DeviceTree.API(Nothing).InitFull Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not fully initialized."
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

            'Check the device tree root device and see if it has an interface instantiated
            If DeviceTree.API(Nothing).App Is Nothing Then
                Dim mesg As String = "SCRIPT: Configuration_Get called, application interface for NodeID " & NodeID.ToString & " on network " & network.HomeID & " is not initialized."
                Util.LogWarning(mesg, Nothing, "")
                mvarConfiguration_Get_Result = False
                Return -1
            End If

        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Get called, exception getting root device for node " & NodeID.ToString & " := " & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            mvarConfiguration_Get_Result = False
            Return -1
        End Try


        Dim this_size As Byte
        Dim this_value As Integer
        Try
            ' The Boolean result becomes the success flag, and this_value is returned whatever
            ' that flag says, so on a False result the caller may get 0 rather than -1 and must
            ' check Configuration_Get_Result.
            mvarConfiguration_Get_Result = DeviceTree.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(DeviceTree.Node_ID, Param, this_value, this_size, -1)
            Return this_value
        Catch ex As Exception
            Dim mesg As String = "SCRIPT: Configuration_Get called, exception calling configuration get command:= " & ex.Message
            Util.LogWarning(mesg, Nothing, "")
            mvarConfiguration_Get_Result = False
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Starts removal of a failed node on the chosen interface and answers with JSON whose Response
    ''' is empty when the removal starts or the interface key is unknown, or holds a message when a
    ''' removal is still running or an exception occurs, e.g. nodeid "300" passes Convert.ToInt32
    ''' but overflows CByte, giving "Error: " plus the exception text.
    ''' </summary>
    Public Function ZwaveFunctionRemoveNode(ByVal nodeid As String, ByVal selected_interface_unique As String) As String
        Dim rv As String = ""
        Dim [interface] As Interface_INI_Data = Nothing
        Try
            If RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso RemoveFailedNodeObjectFromJSON.Running Then
                rv = "Cannot start remove process, a controller function is still running"
            Else
                ' Clears the shared function status text before a new run starts.
                ZwaveFunctionStatus = ""
                'set the interface
                Try
                    [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
                Catch ee As Exception
                    [interface] = Nothing
                End Try

                'start the remove
                If Not IsNothing([interface]) Then
                    ' A new worker replaces the previous one, which the check above showed is no
                    ' longer running.
                    RemoveFailedNodeObjectFromJSON = New RFNSObject([interface].API.MyNetwork, Nothing)
                    RemoveFailedNodeObjectFromJSON.RemoveFailedNode(CByte(Convert.ToInt32(nodeid)))
                End If
            End If
        Catch ex As Exception
            rv = "Error: " & ex.Message
        End Try
        Return "{ ""Response"":""" & rv & """ }"
    End Function

    ''' <summary>
    ''' Sets the global gEnablePolling switch to the given value.
    ''' </summary>
    Public Sub SetPolling(enable As Boolean)
        If enable Then
            gEnablePolling = True
        Else
            gEnablePolling = False
        End If
    End Sub

    ''' <summary>
    ''' Serializes the interface controller's local node count, its own node ID and whether it is
    ''' SUC, SIS or primary into JSON with JavaScriptSerializer; an unknown interface key yields a
    ''' Response error object instead.
    ''' </summary>
    Public Function GetControllerInfo(ByVal selected_interface_unique As String) As String
        Dim [interface] As Interface_INI_Data = Nothing
        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        Dim b() As Byte = Nothing

        If Not IsNothing([interface]) Then
            Dim cntrldata As New controller_data
            cntrldata.num_nodes = [interface].API.CTRL_NodeCountLocal
            cntrldata.controller_nodeid = [interface].API.CTRL_Node
            cntrldata.is_primary = [interface].API.CTRL_IsSUCorSISorPrimary

            Dim rval As String = ""
            rval = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(cntrldata)
            Return rval
        Else
            Return "{ ""Response"":""" & "Error, interface not found" & """ }"
        End If
    End Function
    ''' <summary>
    ''' Returns the routing table bytes the interface API gives for the node, with non-repeating
    ''' nodes removed when RemoveNonRepeatingNodes is True, or Nothing when the API returns none.
    ''' </summary>
    Public Function GetRoutingInfo(ByVal nodeid As Integer, ByVal RemoveNonRepeatingNodes As Boolean, ByVal selected_interface_unique As String) As Byte()
        Dim retval As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown

        Dim [interface] As Interface_INI_Data = Nothing
        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        Dim b As Byte() = [interface].API.GetRoutingInfo(CByte(nodeid), RemoveNonRepeatingNodes, True, False)
        If IsNothing(b) Then
            Return Nothing
        End If
        Return b
    End Function

    ''' <summary>
    ''' Runs Optimize_Node for the node and returns its RNNU_ARR_Returns result as an Integer; the
    ''' interface-not-found case returns 8, and an exception in the call leaves the value of
    ''' Unknown.
    ''' </summary>
    Public Function RequestNodeNeighborUpdate(ByVal nodeid As Integer, ByVal selected_interface_unique As String) As Integer
        Dim retval As ZW_ConstantsEnums.RNNU_ARR_Returns = ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown

        Dim [interface] As Interface_INI_Data = Nothing
        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        If IsNothing([interface]) Then
            Return 8
        End If
        Try
            retval = [interface].API.Optimize_Node(CByte(nodeid), False, False, False, False)
        Catch ex As Exception
        End Try

        Return CInt(retval)
    End Function

    ''' <summary>
    ''' Polls the node's current level through the first of its devices whose command class appears
    ''' in the list below, returning the API's PollResultInfo, or one with No_Update when no device
    ''' matches.
    ''' </summary>
    Public Function RequestNodeLevel(ByVal nodeid As Integer, ByVal selected_interface_unique As String) As Object
        Dim [interface] As Interface_INI_Data = Nothing
        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        Dim devs() As clsZWaveDevice = [interface].API.gZWave.Find_Devices_Using_ZWave_NodeID(CByte(nodeid))
        Dim do_poll As Boolean = False
        Dim mydev As clsZWaveDevice = Nothing
        For Each dev As clsZWaveDevice In devs
            mydev = dev
            ' CENTRAL_SCENE has an empty case, so such a device neither triggers a poll nor stops
            ' the search, and the loop moves on to the node's next device.
            Select Case dev.ZWData.CommandClass

                Case Zensys.ZWave.CommandClasses.Types.CENTRAL_SCENE
                Case Zensys.ZWave.CommandClasses.Types.BINARY_SWITCH
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.DOOR_LOCK
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.MULTILEVEL_SENSOR
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.BARRIER_OPERATOR
                    do_poll = True
                    Exit For
                Case Zensys.ZWave.CommandClasses.Types.METER
                    do_poll = True
                    Exit For
            End Select
        Next
        Dim rval As HomeSeerAPI.IPlugInAPI.PollResultInfo
        If do_poll Then
            rval = [interface].API.Request_Node_Level(mydev, False, False)
        Else
            rval.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.No_Update
        End If

        Return rval

    End Function

    ''' <summary>
    ''' Returns the first interface that is enabled and flagged IsMain, in the list's sorted key
    ''' order, or Nothing when there is none.
    ''' </summary>
    Private Function GetMainInterface() As Interface_INI_Data
        Dim [interface] As Interface_INI_Data = Nothing
        Dim ZWData() As Byte = Nothing

        For x As Integer = 0 To gInterfaceSettings.Count - 1
            [interface] = CType(gInterfaceSettings.GetByIndex(x), Interface_INI_Data)
            If Not [interface].Disabled Then
                If [interface].IsMain Then
                    Return [interface]
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a No Operation frame to the node with the given transmit options and returns the send
    ''' result; an unknown interface key returns False, and a txoption above 255 makes CByte throw
    ''' an OverflowException out of this method.
    ''' </summary>
    Public Function SendNullCommand(ByVal nodeid As Integer, ByVal txoption As Integer, ByVal selected_interface_unique As String) As Boolean
        Dim [interface] As Interface_INI_Data = Nothing
        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        If [interface] Is Nothing Then
            Return False
        End If

        Dim ZWData() As Byte = Nothing

        If [interface].API.App.NO_OPERATION_NO_OPERATION_SET_TX_OPTION(nodeid, CType(CByte(txoption), ZW_ControllerConst.transmit_options_values)) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the node's last working route at auto speed from four comma-separated repeater IDs in
    ''' sroute, e.g. "5,12,0,0" gives s1=5, s2=12, s3=0 and s4=0. It returns the TripleBoolean
    ''' result as an Integer, or 0 when the interface key is unknown.
    ''' </summary>
    Public Function SetCommandRoute(ByVal nodeid As Integer, ByVal sroute As String, ByVal selected_interface_unique As String) As Integer

        Dim [interface] As Interface_INI_Data = Nothing

        Dim s1 As Byte
        Dim s2 As Byte
        Dim s3 As Byte
        Dim s4 As Byte

        Dim dev As clsZWaveDevice = Nothing
        Dim r As ZW_ConstantsEnums.TripleBoolean

        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        If [interface] Is Nothing Then
            Return 0
        End If

        ' Parsing stops at the first missing or unparsable part and the remaining bytes keep their
        ' default 0, e.g. "5,12" sets only s1 and s2 because reading index 2 throws and the
        ' exception is swallowed.
        Try
            s1 = Convert.ToByte(sroute.Split(","c)(0))
            s2 = Convert.ToByte(sroute.Split(","c)(1))
            s3 = Convert.ToByte(sroute.Split(","c)(2))
            s4 = Convert.ToByte(sroute.Split(","c)(3))
        Catch ex As Exception

        End Try

        ' The route is set through the root device's API object, looked up by the same node ID.
        dev = [interface].API.gZWave.Find_Root_Device_Using_ZWave_NodeID(Convert.ToByte(nodeid))
        r = dev.API(Nothing).Friend_FUNC_ID_ZW_SetLastWorkingRoute(Convert.ToByte(nodeid), s1, s2, s3, s4, ZW_ConstantsEnums.LWR_Route_Speed.LWR_SPEED_AUTO, False)
        Return CInt(r)
    End Function

    ''' <summary>
    ''' Sends raw command bytes to a node with the route-ack transmit option and returns an empty
    ''' string on success, or error text when no interface is found or the send fails.
    ''' </summary>
    Public Function SendZwaveRaw(ByVal nodeid As Integer, ByVal data() As Byte, ByVal Length As Integer, ByVal wait_response As Boolean, ByVal selected_interface_unique As String) As String
        Dim [interface] As Interface_INI_Data = Nothing

        Try
            [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
        Catch ex As Exception
            [interface] = Nothing
        End Try

        ' An empty key that matches nothing falls back to the first interface in key order; a
        ' Nothing key also falls back, because Nothing = "" is True in Visual Basic and its Trim
        ' exception above was already caught.
        If [interface] Is Nothing And selected_interface_unique = "" Then
            [interface] = CType(gInterfaceSettings.GetByIndex(0), Interface_INI_Data)
        End If

        If [interface] Is Nothing Then
            Return "Error interface not found"
        End If

        Dim resp() As Byte = Nothing

        If Not [interface].API.MASTER_Send_Data(CByte(nodeid), -1, data, wait_response, Nothing, Nothing, resp, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
            Return "Error sending"
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Returns the user code count held in the lock's root device data as a JSON Response, or an
    ''' error Response; any exception, such as non-numeric nodeid text or no device found for the
    ''' node, ends in the "system error" reply.
    ''' </summary>
    Public Function LockUserCodesMax(ByVal nodeid As String, ByVal selected_interface_unique As String) As String
        Dim rv As String = ""
        Try
            Dim [interface] As Interface_INI_Data = Nothing
            Try
                [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
            Catch ex As Exception
                [interface] = Nothing
            End Try

            If [interface] Is Nothing Then
                rv = "{ ""Response"":""" & "Error, missing interface" & """ }"
                Return rv
            End If

            Dim node As Integer
            node = Convert.ToInt32(nodeid)
            Dim dev As clsZWaveDevice
            dev = [interface].API.gZWave.Find_Root_Device_Using_ZWave_NodeID(Convert.ToByte(node))

            Dim ucodecount As Integer = dev.ZWData.User_Codes_Count

            rv = "{ ""Response"":""" & ucodecount.ToString & """ }"
            Return rv

        Catch ex As Exception
        End Try
        rv = "{ ""Response"":""" & "Error, system error" & """ }"
        Return rv
    End Function

    ''' <summary>
    ''' Returns every stored lock code as produced by the settings page; if that call throws, the
    ''' exception is swallowed and the function returns Nothing, the String default.
    ''' </summary>
    Public Function GetAllUserCodes(ByVal selected_interface_unique As String) As String
        Try
            Return Client.plugin.SettingsPage.LockGetAllLockCodes()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks up the PIN and user name stored for one lock slot, keyed by the interface's HomeID
    ''' string, the node and the slot location. Any exception, e.g. a location above 255 failing
    ''' Convert.ToByte, ends in the "system error" reply.
    ''' </summary>
    Public Function GetUserCodePin(ByVal nodeid As String, ByVal location As String, ByVal selected_interface_unique As String) As String
        Try
            Dim [interface] As Interface_INI_Data = Nothing
            Try
                [interface] = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
            Catch ex As Exception
                [interface] = Nothing
            End Try

            If [interface] Is Nothing Then
                Return "{ ""Response"":""" & "Error, missing interface" & """ }"
            End If

            'get pin in location given
            Dim node As Integer = Convert.ToInt32(nodeid)
            Dim ucodelocation As Byte = Convert.ToByte(location)

            Dim pincode() As Byte = Client.plugin.SettingsPage.LockGetPinCode(Util.HomeIDRawToString([interface].HomeIDRaw), node, ucodelocation)
            Dim pinuser As String = Client.plugin.SettingsPage.LockGetPinUser(Util.HomeIDRawToString([interface].HomeIDRaw), node, ucodelocation)

            ' A slot with no stored PIN still answers ok, with empty pin and user fields, so
            ' callers can tell an empty slot from a lookup failure.
            If pincode Is Nothing Then
                Return "{ ""Response"":""ok"",""pin"":""""" & ",""user"":""""" & "  }"
            End If

            ' The stored PIN bytes are decoded as ASCII text before being placed in the JSON
            ' reply.
            Return "{ ""Response"":""ok"",""pin"":""" & System.Text.Encoding.ASCII.GetString(pincode) & """,""user"":""" & pinuser & """" & "  }"

        Catch ex As Exception

        End Try
        Return "{ ""Response"":""" & "Error, system error" & """ }"
    End Function


#End Region

End Class
End Namespace
