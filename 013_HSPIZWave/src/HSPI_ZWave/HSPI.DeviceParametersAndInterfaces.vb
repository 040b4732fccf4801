' Exposes plugin entry points that the device and interface web pages reach through
' PluginFunction, which looks up a public method of this class by name with reflection and invokes
' it. One group works on Z-Wave nodes. It resolves a network and root device, reads configuration
' parameters into the cache held by SettingsPage, writes a parameter, checks command class
' support, and passes diagnostic and firmware update actions to their feature classes. The other
' group adds, starts, stops, deletes and edits controller interfaces stored in gInterfaceSettings,
' persisting each change with SaveSettings. Most of these methods return text: either an error
' message or a JSON-serialized response object.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web.UI
Imports System.Web.UI.WebControls


Imports System.Data.SQLite

Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports System.Web.Script.Serialization
Imports HSCF.Communication.ScsServices.Service

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits ScsService
    Implements IPlugInAPI


    ''' <summary>
    ''' Reads all parameters again and update current values
    ''' </summary>
    Public Function RefreshDeviceParameterValues(HomeId As String, NodeId As Byte) As String


        'refresh current parameters from device

        'find a device 1st
        Dim zw_net As clsZWNetwork_V3dot0 = Nothing
        ' Both are filled by the first two guarded blocks; the parameter read that follows relies
        ' on the early returns there to have ruled out a missing network or device.
        Dim zw_device As clsZWaveDevice = Nothing
        ' Set once any parameter value is cached, so the cache is written to disk only when
        ' something changed.
        Dim newValueObtained As Boolean = False

        ' A blank or null HomeId is accepted only while exactly one network exists. With two or
        ' more networks the caller must name one.
        Try
            ' network
            If HomeId IsNot Nothing AndAlso Not String.IsNullOrEmpty(HomeId.Trim) Then
                zw_net = DM.Network_Get_30(HomeId)
            Else
                If DM.Network_Count() > 1 Then
                    Return "HomeID was not provided (" & NodeId.ToString & ")"
                Else
                    zw_net = DM.Network_Get_One()
                End If
            End If

            If zw_net Is Nothing Then
                ' Replaced only so the message can be concatenated; the variable is not used after
                ' the return.
                If HomeId Is Nothing Then HomeId = "(null)"
                Return "HomeID network was not found (" & HomeId & ")"
            End If
            If zw_net.gZWave Is Nothing Then Return "Network for " & zw_net.HomeID & " is not initialized."

        Catch ex As Exception
            Return "Exception getting Network:" & ex.Message
        End Try

        Try
            ' The result contract: an empty string means every matching parameter was read, and
            ' any other text is the reason for stopping.
            If InvalidNode(NodeId) Then
                Return "NodeId was invalid (" & NodeId.ToString & ")"
            End If

            'get device
            zw_device = zw_net.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeId)
            ' Parameters are read through the root device, so a NodeId that has no root device is
            ' rejected here.
            If zw_device Is Nothing Then
                Return "Root device for NodeID " & NodeId.ToString & " on network " & zw_net.HomeID & " was Not found."
            End If

            'validate
            If zw_device.API(Nothing) Is Nothing Then Return "Z-Wave interface for NodeID " & NodeId.ToString & " on network " & zw_net.HomeID & " Is Not valid."
            ' Each remaining check guards a property chain used later, API(Nothing).App, so that
            ' the reading loop cannot hit a null part.
            If Not zw_device.API(Nothing).InitFull Then Return "Z-Wave interface for NodeID " & NodeId.ToString & " on network " & zw_net.HomeID & " Is Not fully initialized."
            If zw_device.API(Nothing).App Is Nothing Then Return "Application interface for NodeID " & NodeId.ToString & " on network " & zw_net.HomeID & " Is Not initialized."
        Catch ex As Exception
            Return "Exception getting root device for node " & NodeId.ToString & " := " & ex.Message
        End Try

        Try


            ' Walks every device definition in the settings data and takes those whose
            ' manufacturer ID matches exactly and whose product_id and product_type values contain
            ' the node's IDs. More than one definition can match, and each matching definition's
            ' items are all read.
            If SettingsPage.zwave_settings_all IsNot Nothing Then
                If SettingsPage.zwave_settings_all.ZwaveSettingsDevices IsNot Nothing Then
                    For Each zwSettingsDevice In SettingsPage.zwave_settings_all.ZwaveSettingsDevices

                        'now find the right manufacturer
                        If zw_device.ZWRoot.Manufacturer_ID = zwSettingsDevice.manufacturer_id And
                                zwSettingsDevice.product_id.Contains(zw_device.ZWRoot.Manufacturer_Prod_ID) And
                                zwSettingsDevice.product_type.Contains(zw_device.ZWRoot.Manufacturer_Prod_Type) Then

                            If zwSettingsDevice.ZwaveSettingItems IsNot Nothing Then
                                For Each SetItem In zwSettingsDevice.ZwaveSettingItems

                                    ' An item may be limited to a firmware range written as
                                    ' "start-end". For example, "1.5-3.0" with an application
                                    ' version of 2.0 is read, while 4.0 jumps to the next item. A
                                    ' value that fails to parse is swallowed, and the item is then
                                    ' read as if it had no range.
                                    If SetItem.version_range IsNot Nothing AndAlso SetItem.version_range <> "" AndAlso SetItem.version_range.Contains("-") Then
                                        Try
                                            Dim thisFirmwareVersion = zw_device.ZWRoot.Node_Version_Info._App
                                            Dim startFirmwareVersion = Convert.ToSingle(SetItem.version_range.Split(New Char() {"-"c})(0))
                                            Dim endFirmwareVersion = Convert.ToSingle(SetItem.version_range.Split(New Char() {"-"c})(1))
                                            If thisFirmwareVersion >= startFirmwareVersion And thisFirmwareVersion <= endFirmwareVersion Then
                                                'range ok
                                            Else
                                                'not in range
                                                Continue For
                                            End If
                                        Catch ex As Exception

                                        End Try

                                    End If

                                    'load the current value of this parm now

                                    Dim code As Byte
                                    ' The value left in this variable after CONFIGURATION_GET
                                    ' returns true is what gets cached. The call is made per item,
                                    ' so one device round trip happens for every setting item.
                                    Dim value As Integer
                                    ' A false result from any single item returns at once. Values
                                    ' cached earlier in this loop stay in memory, but
                                    ' SaveParmWrites below is not reached.
                                    If zw_device.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zw_device.Node_ID, SetItem.parameter_number, value, code, zw_device.ZWData.CommandClass_Instance) Then
                                        ' The cache is two levels deep: parm_nodes is keyed by
                                        ' node ID text, and each entry's parm_values is keyed by
                                        ' parameter number text. An existing value is overwritten
                                        ' and a new key is added.
                                        If SettingsPage.ParmWritesAll.parm_nodes.ContainsKey(zw_device.Node_ID) Then
                                            If SettingsPage.ParmWritesAll.parm_nodes(zw_device.Node_ID.ToString).parm_values.ContainsKey(SetItem.parameter_number.ToString) Then
                                                SettingsPage.ParmWritesAll.parm_nodes(zw_device.Node_ID.ToString).parm_values(SetItem.parameter_number.ToString) = value
                                            Else
                                                SettingsPage.ParmWritesAll.parm_nodes(zw_device.Node_ID.ToString).parm_values.Add(SetItem.parameter_number.ToString, value)
                                            End If
                                        Else
                                            ' First value for this node: a new list is created
                                            ' holding just this parameter.
                                            Dim newdict As New ParmValuesList
                                            newdict.parm_values.Add(SetItem.parameter_number.ToString, value)
                                            SettingsPage.ParmWritesAll.parm_nodes.Add(zw_device.Node_ID.ToString, newdict)
                                        End If
                                        newValueObtained = True
                                    Else
                                        Return "Device did not respond, aborting reading parameters, make sure device is awake and try again"
                                    End If

                                Next
                            End If

                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            Return "Exception getting current parameter values for node " & NodeId.ToString & " := " & ex.Message
        End Try

        'only save if needed
        If newValueObtained Then
            ' Persists the whole ParmWritesAll cache.
            SettingsPage.SaveParmWrites()
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Sets value for device device parameter
    ''' </summary>
    Public Function SetDeviceParameterValue(homeId As String, nodeId As Byte, param As Byte, size As Byte, value As Integer) As String

        ' Configuration_Set does the work; this wrapper only turns its ConfigResult into a word
        ' for the page.
        Dim Status = Configuration_Set(homeId, nodeId, param, size, value)
        Dim ValueToReturn As String

        ' "Queued" is reported separately from "Success", so callers can tell the two outcomes
        ' apart. Any value other than the three listed becomes "Unknown".
        Select Case Status
            Case ConfigResult.Failed
                ValueToReturn = "Failed"
            Case ConfigResult.Queued
                ValueToReturn = "Queued"
            Case ConfigResult.Success
                ValueToReturn = "Success"
            Case Else
                ValueToReturn = "Unknown"
        End Select

        Return ValueToReturn
    End Function


    ''' <summary>
    ''' checks the specified network id and if it exists and supports the specific command class, returns true otherwise false
    ''' </summary>
    Public Function DeviceSupportsCommandClass(homeId As String, nodeId As Byte, commandClassId As Byte) As Boolean
        ' Network resolution follows the same rule as RefreshDeviceParameterValues: a blank homeId
        ' is resolved only when one network exists.
        Dim zw_net As clsZWNetwork_V3dot0 = Nothing
        Try
            If homeId IsNot Nothing AndAlso Not String.IsNullOrEmpty(homeId.Trim) Then
                zw_net = DM.Network_Get_30(homeId)
            Else
                If DM.Network_Count() > 1 Then
                    Return False
                Else
                    zw_net = DM.Network_Get_One()
                End If
            End If

            If zw_net Is Nothing Then
                Return False
            End If

            ' The raw byte is cast straight to the command class enum. Any exception along the
            ' way, including one from the lookup, is reported as False rather than raised.
            Return zw_net.NodeSupportsClass(nodeId, CType(commandClassId, Zensys.ZWave.CommandClasses.Types))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Invoked by JS from page Z-Wave diagnostic function (at device page), actions are 'start'|'status'|'abort'
    ''' </summary>
    Public Function ZwaveDeviceDiagFunction(action As String, zwfunction As String, dvRef As String) As String
        ' action selects the DeviceDiagFeature call. Only "start" and "status" pass zwfunction and
        ' dvRef; "abort" takes no arguments.
        Try
            Dim result As JsonResponse

            Select Case action
                Case "start"
                    result = DeviceDiagFeature.StartDeviceDiagFunction(zwfunction, dvRef)

                Case "status"
                    result = DeviceDiagFeature.GetDeviceDiagFunctionStatus(zwfunction, dvRef)

                Case "abort"
                    result = DeviceDiagFeature.CancelDeviceDiagFunction()

                Case Else
                    result = New JsonResponse("Invalid action type")

            End Select


            ' Every branch, including an unknown action, produces a JsonResponse, so the page
            ' always receives JSON.
            Return New JavaScriptSerializer().Serialize(result)

        Catch ex As Exception
            ' Errors also come back as serialized JSON, with the message and stack trace, instead
            ' of as an exception.
            Dim errorText As String = String.Format("Error while processing device diagnostic function {0} : {1}", ex.Message, ex.StackTrace)
            Return New JavaScriptSerializer().Serialize(New JsonResponse(errorText))
        End Try
    End Function

    ''' <summary>
    ''' Invoked by JS from page Z-Wave firmware update (at device page), actions are 'start'|'status'|'abort'
    ''' </summary>
    Public Function ZwaveDeviceFirmwareUpdate(action As String, dvRef As String, file As String) As String
        ' Same dispatch pattern as the diagnostic entry point. Here dvRef goes to all three
        ' actions, and only "start" takes the file argument.
        Try
            Dim result As JsonResponse

            Select Case action
                Case "start"
                    result = DeviceFirmwareUpdate.StartDeviceFirmwareUpdate(dvRef, file)

                Case "status"
                    result = DeviceFirmwareUpdate.GetDeviceFirmwareUpdateStatus(dvRef)

                Case "abort"
                    result = DeviceFirmwareUpdate.CancelDeviceFirmwareUpdate(dvRef)

                Case Else
                    result = New JsonResponse("Invalid action type")

            End Select

            ' Serializes whichever JsonResponse the chosen action produced.
            Return New JavaScriptSerializer().Serialize(result)
        Catch ex As Exception
            Dim errorText As String = String.Format("Error while processing device firmware update {0} : {1}", ex.Message, ex.StackTrace)
            ' Exceptions are returned as JSON carrying the message and stack trace.
            Return New JavaScriptSerializer().Serialize(New JsonResponse(errorText))
        End Try
    End Function

    ''' <summary>
    ''' Builds a new interface record from a model name and up to two config strings whose meaning
    ''' depends on the model. ZNET uses config1 as its name. Ethernet uses config1 as the address
    ''' and config2 as the port. USB types use neither. Serial uses config1 as the port, except for
    ''' the INTERNAL model. The new record is stored disabled, and the JSON response returns its
    ''' key.
    ''' </summary>
    Public Function AddInterface(model As String, name As String, config1 As String, config2 As String) As String
        Dim ResultAddInterface As New AddInterfaceResponse
        Try
            ' model must be an enum member name such as "ZNET". An unknown name throws and is
            ' reported by the outer handler using only the exception message.
            Dim zWModel = CType(CInt([Enum].Parse(GetType(ZwaveInterfaceModel), model)), ZwaveInterfaceModel)
            Dim tmpIface As New clsZW_IFace(zWModel)

            ' The model decides the connection type through clsZW_IFace. The branches below test
            ' the ZNET model first, then fall back to the connection type.
            Dim zType As ZwaveInterfaceType = tmpIface.ZType

            Dim tmpIFaceData As New Interface_INI_Data

            If zWModel = ZwaveInterfaceModel.ZNET Then

                tmpIFaceData.ZNETName = config1

            ElseIf zType = ZwaveInterfaceType.ETHERNET Then

                tmpIFaceData.IPAddress = config1
                Try
                    ' A non-numeric port ends the add before anything is stored in
                    ' gInterfaceSettings.
                    tmpIFaceData.Port = Convert.ToInt32(config2)
                Catch ex As Exception
                    ResultAddInterface.Response = String.Format("Error while adding new interface : {0} : {1}", ex.Message, ex.StackTrace)
                    ResultAddInterface.Result = False

                    Return New JavaScriptSerializer().Serialize(ResultAddInterface)
                End Try

            ElseIf zType = ZwaveInterfaceType.USB_HID Or zType = ZwaveInterfaceType.USB_FTDI_Cooper Then

                'nothing to store here, no config

            Else
                'SERIAL

                If zWModel = ZwaveInterfaceModel.INTERNAL Then

                    ' The INTERNAL model needs no port from the page; the fixed serial device path
                    ' depends on the board detected.
                    If IsBPIBoard() Then
                        tmpIFaceData.COMPort = "/dev/ttyS2"

                    Else
                        tmpIFaceData.COMPort = "/dev/ttyAMA0"
                    End If

                Else
                    ''this needs a selected comm port
                    tmpIFaceData.COMPort = config1

                End If

            End If

            'common data
            tmpIFaceData.FriendlyName = name
            ' New interfaces start disabled. StartInterface only proceeds when Disabled is true,
            ' so this is the state it expects.
            tmpIFaceData.Disabled = True 'disabled by default
            ' A fresh GUID becomes the collection key, trimmed and upper-cased below. Callers
            ' later pass that same key to the start, stop, update and delete methods.
            tmpIFaceData.Unique = GenGUID()
            tmpIFaceData.IFace = tmpIface
            tmpIFaceData.IsMain = False

            ' Counts attempts after a key collision. A failed Add sets keyAlreadyExists and a new
            ' GUID is generated, and the loop ends once triesLeft reaches 5.
            Dim triesLeft As Integer = 0
            Dim keyAlreadyExists As Boolean = False

            Do
                ' The Add happens under the collection's SyncRoot, the same lock DeleteInterface
                ' takes for Remove.
                SyncLock gInterfaceSettings.SyncRoot
                    Try
                        ' try adding the interface to the list at the unique key position
                        gInterfaceSettings.Add(tmpIFaceData.Unique.Trim.ToUpper, tmpIFaceData)

                    Catch ex As Exception
                        keyAlreadyExists = True
                    End Try
                End SyncLock
                If keyAlreadyExists Then
                    triesLeft += 1
                    tmpIFaceData.Unique = GenGUID()
                    If triesLeft >= 5 Then Exit Do
                Else
                    Exit Do
                End If
            Loop

            ' Whether the add is reported as failed depends only on this flag after the loop.
            If keyAlreadyExists Then
                ResultAddInterface.Response = "Failed to add the interface to the interface collection."
                ResultAddInterface.Result = False
                'add to log
                LogError("Config failed to add the interface to the interface collection.", Nothing, "")
            Else
                ResultAddInterface.Response = "Interface added successfully"
                ResultAddInterface.Result = True
                ' The key is handed back so the page can act on the new interface.
                ResultAddInterface.Unique = tmpIFaceData.Unique
                'save the new settings
                SaveSettings(False) ' also add to page list (ajax call that follows reloads the list)
            End If

        Catch ex As Exception
            ' Result is not assigned on this path; only the message is filled.
            ResultAddInterface.Response = String.Format("Exception thrown while adding interface: {0}", ex.Message)
        End Try
        Return New JavaScriptSerializer().Serialize(ResultAddInterface)
    End Function

    ''' <summary>
    ''' Starts a Z-Wave interface
    ''' </summary>
    ''' <returns></returns>
    Public Function StartInterface(unique As String) As String
        ' Starts a stored interface. It is marked enabled and saved before the start is attempted,
        ' so the saved state asks for a start on the next launch even if this attempt fails.
        Dim result As New JsonResponse
        Try

            'validations
            If String.IsNullOrWhiteSpace(unique) Then
                result.Result = False
                result.Response = "Invalid unique ID"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            ' Lookup is by the exact key text, so the key must be passed as it was stored.
            If Not gInterfaceSettings.Contains(unique) Then
                result.Result = False
                result.Response = $"Cannot find interface with ID of {unique}"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            Dim settings = DirectCast(gInterfaceSettings.Item(unique), Interface_INI_Data)

            '' interface should be disabled, should enable first
            If Not settings.Disabled Then
                result.Result = False
                result.Response = $"Interface {unique} is already started"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            '' enable in case even if start failed, we need it started next time
            settings.Disabled = False
            ' START marks the pending action while InitSingleInterface runs; it is set back to
            ' IDLE right afterward in either outcome.
            settings.InitAction = InitActionMode.START
            gInterfaceSettings(unique) = settings
            SaveSettings(False)

            '' start
            Dim failure = InitSingleInterface(unique, True)
            Try
                '' action no longer required to start
                gInterfaceSettings(unique).InitAction = InitActionMode.IDLE
            Catch
            End Try

            ' On failure the record is read again, because InitSingleInterface may have replaced
            ' it, and its API is shut down. Any error from the shutdown is ignored.
            If Not String.IsNullOrEmpty(failure.Result) Then

                '' retrieve interface and new state
                settings = DirectCast(gInterfaceSettings.Item(unique), Interface_INI_Data)

                '' return value is error
                LogError("The Interface failed the initialization: " & failure.Result, Nothing, "")

                '' some failure, make sure of further clean up
                Try
                    settings.API.ShutDown_ZWaveAPI()
                Catch
                End Try

                result.Result = False
                result.Response = $"Interface {settings.FriendlyName} failed to start.  Please try again from the Manage Interfaces page. ERROR: {failure.Result}"

            Else
                ' Saved again after a successful start, then the record is re-read to get the
                ' object the start produced.
                SaveSettings(False)

                'get the latest interface object
                settings = DirectCast(gInterfaceSettings.Item(unique), Interface_INI_Data)
                Try
                    If settings IsNot Nothing AndAlso settings.API IsNot Nothing Then
                        ' The network is written to the database only when the controller reports
                        ' a valid home ID and a network object exists. Errors here do not change
                        ' the reported result.
                        If settings.API.ValidHomeID() AndAlso settings.API.MyNetwork() IsNot Nothing Then
                            DoDBConfigItem(DBDoWhat.SaveZWNetwork, settings.API.MyNetwork, 0)
                        End If
                    End If
                Catch
                End Try


                ' A start without errors can still report trouble: if InitFull is false the
                ' response is negative, even though the interface stays enabled.
                If settings IsNot Nothing AndAlso settings.API IsNot Nothing AndAlso Not settings.API.InitFull Then
                    'some major issue with the init, warn user
                    result.Result = False
                    result.Response = $"Interface {settings.FriendlyName} is experiencing trouble initializing."
                Else
                    result.Result = True
                    result.Response = $"Interface {settings.FriendlyName} started successfully"
                End If
            End If

        Catch ex As Exception
            result.Result = False
            result.Response = $"Exception thrown while starting interface : {ex.Message}"
        End Try

        Return New JavaScriptSerializer().Serialize(result)
    End Function

    ''' <summary>
    ''' The reverse of StartInterface: the interface must be enabled. It is marked disabled and IDLE
    ''' and saved before the API is shut down, so an exception from the shutdown still leaves it
    ''' disabled in the saved settings.
    ''' </summary>
    Public Function StopInterface(unique As String) As String
        Dim result As New JsonResponse
        Try
            'validations
            If String.IsNullOrWhiteSpace(unique) Then
                result.Result = False
                result.Response = "Invalid unique ID"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            If Not gInterfaceSettings.Contains(unique) Then
                result.Result = False
                result.Response = $"Cannot find interface with ID of {unique}"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            Dim settings = CType(gInterfaceSettings.Item(unique), Interface_INI_Data)

            '' interface should be enabled to be stopped
            If settings.Disabled Then
                result.Result = False
                result.Response = $"Interface {unique} is already disabled"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            '' mark disabled
            settings.Disabled = True
            settings.InitAction = InitActionMode.IDLE
            gInterfaceSettings(unique) = settings
            SaveSettings(False)

            '' stop
            settings.API.ShutDown_ZWaveAPI()

            result.Result = True
            result.Response = $"Interface {settings.FriendlyName} stopped successfully"


        Catch ex As Exception
            result.Result = False
            result.Response = $"Exception thrown while stopping interface : {ex.Message}"
        End Try

        Return New JavaScriptSerializer().Serialize(result)
    End Function

    ''' <summary>
    ''' Deletes a disabled interface. The record is removed from gInterfaceSettings under the lock
    ''' first, and the API shutdown and removal from the data manager's per-network list follow.
    ''' </summary>
    Public Function DeleteInterface(unique As String) As String
        Dim result As New JsonResponse
        Try

            'validations
            If String.IsNullOrWhiteSpace(unique) Then
                result.Result = False
                result.Response = "Invalid unique ID"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            If Not gInterfaceSettings.Contains(unique) Then
                result.Result = False
                result.Response = $"Cannot find interface with ID of {unique}"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            Dim cur_Iface = CType(gInterfaceSettings.Item(unique), Interface_INI_Data)

            '' interface should be disabled, should disable first
            If Not cur_Iface.Disabled Then
                result.Result = False
                result.Response = $"Cannot delete interface {unique} because it is enabled. Disable it first."
                Return New JavaScriptSerializer().Serialize(result)
            End If

            ' A Remove failure is ignored; the method goes on to clean up and save.
            SyncLock gInterfaceSettings.SyncRoot
                Try
                    gInterfaceSettings.Remove(unique)
                Catch ex As Exception

                End Try
            End SyncLock

            Dim _ifstuff As clsZWDataManager.clsZWStuff = Nothing
            Try
                ' The data manager's entry is looked up by the controller's home ID. Any failure,
                ' such as an API without a home ID, just skips the later removal.
                _ifstuff = DM.IFStuff_Get(cur_Iface.API.CTRL_HomeID)
            Catch ex As Exception
                _ifstuff = Nothing
            End Try

            ' Each cleanup step has its own handler, so one failing step does not stop the others
            ' or the final save.
            Try
                cur_Iface.API.ShutDown_ZWaveAPI()
            Catch ex As Exception

            End Try

            If _ifstuff IsNot Nothing Then
                Try
                    _ifstuff.IFace_Remove(cur_Iface.API.gFriendlyName)
                Catch
                End Try
            End If

            SaveSettings(False)

            result.Result = True
            result.Response = $"Interface {cur_Iface.FriendlyName} deleted successfully"

        Catch ex As Exception
            result.Result = False
            result.Response = $"Exception thrown while deleting interface : {ex.Message}"
        End Try

        Return New JavaScriptSerializer().Serialize(result)
    End Function

    ''' <summary>
    ''' Edits a disabled interface. Only fields relevant to its model or connection type are
    ''' considered, and only non-blank values that differ from the stored ones are applied.
    ''' </summary>
    Public Function UpdateInterface(unique As String, name As String, znet As String, ipaddress As String, port As String, comport As String) As String
        Dim result As New JsonResponse
        Try
            'validations
            If String.IsNullOrWhiteSpace(unique) Then
                result.Result = False
                result.Response = "Invalid unique ID"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            If Not gInterfaceSettings.Contains(unique) Then
                result.Result = False
                result.Response = $"Cannot find interface with ID of {unique}"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            ' This record is only read. The changes go onto the copy below, which replaces the
            ' entry only after every field has been processed.
            Dim cur_Iface = DirectCast(gInterfaceSettings.Item(unique), Interface_INI_Data)

            '' interface should be disabled, should disable first
            If Not cur_Iface.Disabled Then
                result.Result = False
                result.Response = $"Cannot update interface {unique} because it is enabled. Disable it first."
                Return New JavaScriptSerializer().Serialize(result)
            End If

            If String.IsNullOrWhiteSpace(name) Then
                result.Result = False
                result.Response = "Invalid name"
                Return New JavaScriptSerializer().Serialize(result)
            End If

            '' start by copying the interface - this makes sure copy of sensitive details 
            Dim updatedIface = cur_Iface.Copy()

            '' name
            If Not name.Equals(cur_Iface.FriendlyName) Then

                LogDebug($"Updating name on interface {unique} to {name}", Nothing, "")

                '' set new name
                updatedIface.FriendlyName = name

            End If

            '' interface specific properties
            Select Case cur_Iface.IFace?.ZModel

                ' ZNET interfaces take only the znet argument. The address, port and COM port
                ' arguments are ignored for them.
                Case ZwaveInterfaceModel.ZNET

                    If Not String.IsNullOrWhiteSpace(znet) AndAlso Not znet.Equals(cur_Iface.ZNETName) Then
                        updatedIface.ZNETName = znet
                    End If

                Case Else
                    Select Case cur_Iface.IFace.ZType

                        Case ZwaveInterfaceType.ETHERNET
                            If Not String.IsNullOrWhiteSpace(ipaddress) AndAlso Not ipaddress.Equals(cur_Iface.IPAddress) Then
                                updatedIface.IPAddress = ipaddress
                            End If

                            ' The port is compared as text. A non-numeric value throws here,
                            ' before the collection is touched, so the stored record stays
                            ' unchanged.
                            If Not String.IsNullOrWhiteSpace(port) AndAlso Not port.Equals(cur_Iface.Port.ToString) Then
                                updatedIface.Port = Convert.ToInt32(port)
                            End If

                        ' USB interfaces have no editable connection settings.
                        Case ZwaveInterfaceType.USB_HID, ZwaveInterfaceType.USB_FTDI_Cooper


                        ' Any remaining type is treated as serial, using the comport argument.
                        Case Else
                            'serial types
                            If Not String.IsNullOrWhiteSpace(comport) AndAlso Not comport.Equals(cur_Iface.COMPort) Then
                                updatedIface.COMPort = comport
                            End If
                    End Select
            End Select

            '' all that can change changed

            '' store - this must not be locked up during the save process
            gInterfaceSettings(unique) = updatedIface

            '' save to disk
            SaveSettings(False) ' also add to page list (ajax call that follows reloads the list)

            result.Result = True
            ' The message uses the name from before the update.
            result.Response = $"Interface {cur_Iface.FriendlyName} updated successfully"

        Catch ex As Exception
            result.Result = False
            result.Response = $"Exception thrown while updating interface : {ex.Message}"
        End Try

        Return New JavaScriptSerializer().Serialize(result)
    End Function

    ''' <summary>
    ''' Builds the list shown in device pickers: one entry per device, labelled "Location2 Location
    ''' Name". For example, "Upstairs Bedroom Lamp" is paired with its dvRef as text.
    ''' </summary>
    Public Function GetDeviceList() As List(Of LiqDeviceItem)
        Dim DevicesFound As New List(Of LiqDeviceItem)

        Dim nets As clsZWNetwork_V3dot0() = DM.Network_Get_All
        ' An empty array returns the empty list at once.
        If nets IsNot Nothing AndAlso nets.Length < 1 Then
            Return DevicesFound
        End If

        For Each net As clsZWNetwork_V3dot0 In nets
            Dim devs As List(Of clsZWaveDevice) = net.MyDevicesSortedName(False)
            ' The null-conditional makes a null device list compare as Nothing, so the Continue
            ' does not fire for it.
            If devs?.Count < 1 Then
                Continue For
            End If
            For Each dev In devs
                'skip invalid nodes, child devices and the interface
                If InvalidNode(dev.Node_ID) Or dev.ZWData.CHILD Or net.gZWave.IsControllerInterface(dev.Node_ID) Then Continue For
                DevicesFound.Add(New LiqDeviceItem(dev.dvRef.ToString, String.Format("{0} {1} {2}", dev.Location2, dev.Location, dev.Name)))
            Next
        Next

        Return DevicesFound
    End Function

    ''' <summary>
    ''' Generic entry point that the web pages call by name. proc must match a public method of this
    ''' class, and parms must fit that method's signature.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginFunction
        Try
            Dim thisType As Type = Me.GetType()
            ' GetMethod looks up a public method by that name with no argument types, so the
            ' caller's parms decide nothing here.
            Dim thisProc As Reflection.MethodInfo = thisType.GetMethod(proc)
            If thisProc Is Nothing Then
                LogError("Method " & proc & " does not exist in this plugin.", Nothing, "")
                Return Nothing
            End If

            ' The invoked method's own return value is passed back unchanged. An unknown name, or
            ' any exception, is logged and yields Nothing.
            Return thisProc.Invoke(Me, parms)
        Catch ex As Exception
            LogError("Error in PluginProc: " & ex.Message, Nothing, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Property counterpart of PluginFunction: proc names a public property, and parms serve as
    ''' index arguments (none for an ordinary property).
    ''' </summary>
    Public Function PluginPropertyGet(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginPropertyGet
        Try
            Dim thisType As Type = Me.GetType()
            Dim thisProc As Reflection.PropertyInfo = thisType.GetProperty(proc)
            If thisProc Is Nothing Then
                LogError("Property " & proc & " does not exist in this plugin.", Nothing, "")
                Return Nothing
            End If

            ' Reads the property on this instance. A missing property or a failure in the getter
            ' is logged and yields Nothing.
            Return thisProc.GetValue(Me, parms)
        Catch ex As Exception
            LogError("Error in PluginPropertyGet: " & ex.Message, Nothing, "")
        End Try
        Return Nothing
    End Function

End Class
End Namespace
