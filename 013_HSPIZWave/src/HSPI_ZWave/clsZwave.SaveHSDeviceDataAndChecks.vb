' Copies a Z-Wave node's discovered properties into the PlugExtraData of its HomeSeer device,
' sends SWITCH ALL on/off frames to node lists, runs the network-key part of secure inclusion, and
' makes sure a device has value/status pairs. The save path reads from three sources (the device's
' ZWData, its ZWRoot and the network object's per-node class lists) and writes each value under a
' fixed name through SPD. The whole data set is then written back to the device in one set. A
' "v4_resave" marker written at the end lets later calls skip devices that were already saved in
' this layout.
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI


Imports System.Data.SQLite

Imports HSPI_ZWave.ZW_ConstantsEnums
Imports Zensys.ZWave

Imports HSPI_ZWave

Namespace HSPI_ZWave
Partial Friend Class clsZwave


#Region "Part of Devices Class"
#Region "Devices"

#Region "Z-Wave Device Management"


    ''' <summary>
    ''' Exits without writing anything if the device, its ZWData, HSDV or ZWRoot, or the host
    ''' interface is missing, or if no network matches the device's HomeID. With skipResave True, a
    ''' device whose existing data already carries v4_resave = True is left untouched. A missing or
    ''' unreadable flag lets the save proceed.
    ''' </summary>
    Friend Sub Devices_98_SaveHSDeviceData(ByRef zd As clsZWaveDevice, Optional ByVal skipResave As Boolean = False)
        If (zd Is Nothing) Then Exit Sub
        If (zd.ZWData Is Nothing) Then Exit Sub
        If (zd.HSDV Is Nothing) Then Exit Sub
        If (zd.ZWRoot Is Nothing) Then Exit Sub
        If (hs Is Nothing) Then Exit Sub

        Dim pED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
        Dim NB As clsZWNetwork_V3dot0 = Nothing
        Dim sDebug As String = ""

        Try
            NB = DM.Network_Get_30(zd.HomeID)
            If NB Is Nothing Then Exit Sub


            pED = zd.HSDV.PlugExtraData_Get(hs)
            ' A device with no extra data yet gets a fresh container, so the first save builds it
            ' from scratch.
            If pED Is Nothing Then pED = New HomeSeerAPI.PlugExtraData.clsPlugExtraData


            If skipResave = True Then
                Try
                    ' GetNamed may return Nothing or a non-Boolean value, and CBool could then
                    ' throw; the empty Catch makes that count as "not yet saved".
                    If CBool(pED.GetNamed("v4_resave")) = True Then Exit Sub
                Catch ex As Exception
                End Try
            End If

            ' sDebug records which field is being written, so the outer Catch can name the step
            ' that failed. Each value replaces any earlier entry of the same name.
            sDebug = "HomeID"
            SPD("HomeID", zd.HomeID, pED)
            sDebug = "Node_ID"
            SPD("Node_ID", zd.Node_ID, pED)
            sDebug = "Relationship"
            SPD("Relationship", CInt(zd.HSDV.Relationship(hs)), pED)
            sDebug = "BasicType"
            SPD("BasicType", CByte(zd.ZWRoot.BasicType), pED)
            sDebug = "Capability"
            SPD("Capability", zd.ZWRoot.Capability, pED)
            sDebug = "GenericType"
            SPD("GenericType", CByte(zd.ZWRoot.GenericType), pED)
            sDebug = "Security"
            SPD("Security", zd.ZWRoot.Security, pED)
            sDebug = "SpecificType"
            SPD("SpecificType", CInt(zd.ZWRoot.SpecificType), pED)

            'Unable to serialize Enum array
            sDebug = "Classes_Present"
            ' Classes_Present and Secure_Classes_Present are stored as returned by the network
            ' object. The four class lists below go through ZWCConvert and are stored as Byte
            ' arrays.
            SPD("Classes_Present", NB.Classes_Present(zd.Node_ID), pED)
            sDebug = "Secure_Classes_Present"
            SPD("Secure_Classes_Present", NB.Secure_Classes_Present(zd.Node_ID), pED)
            sDebug = "Classes_Controlled"
            SPD("Classes_Controlled", ZWCConvert(NB.Classes_Controlled(zd.Node_ID)), pED)
            sDebug = "Classes_Controlled_Secure"
            SPD("Classes_Controlled_Secure", ZWCConvert(NB.Classes_Controlled_Secure(zd.Node_ID)), pED)
            sDebug = "Classes_Supported"
            SPD("Classes_Supported", ZWCConvert(NB.Classes_Supported(zd.Node_ID)), pED)
            sDebug = "Classes_Supported_Secure"
            SPD("Classes_Supported_Secure", ZWCConvert(NB.Classes_Supported_Secure(zd.Node_ID)), pED)


            sDebug = "CCBasic"
            SPD("CCBasic", zd.ZWData.CCBasic, pED)
            sDebug = "ccs_Scale"
            SPD("ccs_Scale", zd.ZWData.ccs_Scale, pED)
            sDebug = "ccs_SubType"
            SPD("ccs_SubType", zd.ZWData.ccs_SubType, pED)
            sDebug = "ccs_Type"
            SPD("ccs_Type", zd.ZWData.ccs_Type, pED)
            sDebug = "CommandClass"
            SPD("CommandClass", CByte(zd.ZWData.CommandClass), pED)
            sDebug = "CommandClass_Instance"
            SPD("CommandClass_Instance", zd.ZWData.CommandClass_Instance, pED)
            sDebug = "CommandClass_Version"
            SPD("CommandClass_Version", zd.ZWData.CommandClass_Version, pED)

            sDebug = "GotCCVersion"
            SPD("GotCCVersion", zd.ZWData.GotCCVersion, pED)

            sDebug = "Manufacturer_ID"
            SPD("Manufacturer_ID", zd.ZWRoot.Manufacturer_ID, pED)
            sDebug = "Manufacturer_Prod_ID"
            SPD("Manufacturer_Prod_ID", zd.ZWRoot.Manufacturer_Prod_ID, pED)
            sDebug = "Manufacturer_Prod_Type"
            SPD("Manufacturer_Prod_Type", zd.ZWRoot.Manufacturer_Prod_Type, pED)

            Dim Bytes() As Byte = Nothing
            sDebug = "Multi_Channel_Endpoint_Caps"
            Bytes = Nothing
            Try
                ' Object-valued properties are serialized into a byte array before storing. If
                ' serialization throws, the entry is still written, but with Nothing, so an old
                ' value under that name is removed rather than kept.
                Util.SerializeObject(zd.ZWRoot.Multi_Channel_Endpoint_Caps, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)

            sDebug = "Multi_Instance_Info"
            Bytes = Nothing
            Try
                Util.SerializeObject(zd.ZWRoot.Multi_Instance_Info, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)

            Try
                sDebug = "Node_Version"
                ' Drops the single "Node_Version" entry, which is replaced by the separate
                ' Node_Version_* fields written next. The Catch covers the case where the entry is
                ' absent or the removal throws.
                pED.RemoveNamed(sDebug)
            Catch ex As Exception
            End Try
            sDebug = "Node_Version_App"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._App, pED)
            sDebug = "Node_Version_AppString"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._AppString, pED)
            sDebug = "Node_Version_LibType"
            SPD(sDebug, CByte(zd.ZWRoot.Node_Version_Info._LibType), pED)
            sDebug = "Node_Version_ZWave"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._ZWave, pED)
            sDebug = "Node_Version_Hardware"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._Hardware, pED)
            sDebug = "Node_Version_Firm_Sub_0"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._Firm_Sub_0, pED)
            sDebug = "Node_Version_Firm_Sub_1"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._Firm_Sub_1, pED)
            sDebug = "Node_Version_Firm_Sub_2"
            SPD(sDebug, zd.ZWRoot.Node_Version_Info._Firm_Sub_2, pED)

            sDebug = "PollChanges"
            Bytes = Nothing
            Try
                Util.SerializeObject(zd.ZWData.PollChanges, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)


            sDebug = "PollRate"
            SPD("PollRate", zd.ZWData.PollRate, pED)

            sDebug = "Scene"
            Bytes = Nothing
            Try
                Util.SerializeObject(zd.ZWData.Scene, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)
            sDebug = "Scene_Button"
            SPD("Scene_Button", zd.ZWData.Scene_Button, pED)


            sDebug = "Support_Byte"
            SPD("Support_Byte", zd.ZWData.Support_Byte, pED)

            sDebug = "Support_UShort"
            SPD("Support_UShort", zd.ZWData.Support_UShort, pED)

            sDebug = "WakeUp_Support"
            Bytes = Nothing
            Try
                Util.SerializeObject(zd.ZWRoot.WakeUp_Support, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)

            sDebug = "ZWPlusInfo"
            Bytes = Nothing
            Try
                Util.SerializeObject(zd.ZWRoot.ZWPlusInfo, Bytes)
            Catch ex As Exception
                Bytes = Nothing
            End Try
            SPD(sDebug, Bytes, pED)


            sDebug = "v4_resave"
            ' Written last among the fields, so the marker is only present if every earlier step
            ' ran without reaching the outer Catch.
            SPD(sDebug, True, pED)

            sDebug = "Setting updated PED on HS Device"
            Try
                Dim DV As Scheduler.Classes.DeviceClass = Nothing
                DV = zd.HSDV

                If DV IsNot Nothing Then
                    If pED IsNot Nothing Then
                        ' The data is only stored on the device by this assignment, so any failure
                        ' before this point leaves the device's stored data unchanged. A failure
                        ' here is logged separately from a failure while building the fields.
                        If hs IsNot Nothing Then DV.PlugExtraData_Set(hs) = pED
                    End If
                End If
            Catch ex As Exception
                Util.LogWarning("Exception saving Z-Wave device information in the HomeSeer device (Failed on SET): " & ex.Message, Nothing, "")
            End Try

        Catch ex As Exception
            Util.LogWarning("Exception saving some Z-Wave device information in the HomeSeer device (Failed on " & sDebug & "): " & ex.Message, Nothing, "")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces a named entry by removing it first and then adding it, so repeated saves do not
    ''' pile up duplicates. A null or blank name or a null container is ignored, and any exception
    ''' from the container is swallowed, so one bad value never stops the caller's sequence.
    ''' </summary>
    Private Sub SPD(ByVal Name As String, ByRef obj As Object, ByRef PD As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
        If (Name Is Nothing) Then Exit Sub
        If (String.IsNullOrEmpty(Name.Trim)) Then Exit Sub
        If (PD Is Nothing) Then Exit Sub

        Try
            PD.RemoveNamed(Name)
            PD.AddNamed(Name, obj)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Turns an array of command-class enum values into a Byte array by casting each value. A
    ''' Nothing input returns Nothing and an empty input returns an empty array, so callers can tell
    ''' "no list" from "empty list".
    ''' </summary>
    Private Function ZWCConvert(ByRef C() As Zensys.ZWave.CommandClasses.Types) As Byte()
        Dim something As New List(Of Byte)

        If C Is Nothing Then Return Nothing
        If C.Length < 1 Then Return something.ToArray

        For [iF] As Integer = 0 To C.Length - 1
            something.Add(CByte(C([iF])))
        Next

        Return something.ToArray
    End Function


    ''' <summary>
    ''' Returns 1 for a null or empty node list, -1 if a node's interface is missing or any unicast
    ''' fails, and 0 otherwise. Broadcast or multicast frames are sent first when requested, but
    ''' every node is then also sent the frame individually, and only those individual sends decide
    ''' the result.
    ''' </summary>
    Friend Function DS_Set_SwitchAll_Real(ByVal NodeList() As Byte, ByVal All_On As Boolean, Optional ByVal Broadcast As Boolean = False) As Integer
        If NodeList Is Nothing Then Return 1
        If NodeList.Length < 1 Then Return 1

        Dim lclZWAPI As ZWaveAPI = Nothing
        Dim Data() As Byte = Nothing
        If All_On = True Then
            Data = FrameGenerator.Zw_SwitchAllOnFrame
        Else
            Data = FrameGenerator.Zw_SwitchAllOffFrame
        End If
        Dim FunctionID() As Byte = Nothing

        If Broadcast = True Then
            Dim bRes As Boolean = False
            ' MatchNodesToZWAPI groups the requested nodes by the interface that serves them. Each
            ' interface that has at least one node sends one frame to node 255, the Z-Wave
            ' broadcast node ID.
            Dim nZO() As ZW_ConstantsEnums.ZWAPINodes = MatchNodesToZWAPI(NodeList)
            If Not (nZO Is Nothing) Then
                If (nZO.Length > 0) Then
                    For iO As Integer = 0 To nZO.Length - 1
                        If nZO(iO).ZWAPI IsNot Nothing Then
                            If nZO(iO).colNodes.Count > 0 Then
                                bRes = nZO(iO).ZWAPI.MASTER_Send_Data(255, -1, Data, False, 0, Nothing, FunctionID, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                            End If
                        End If
                    Next
                End If
            End If
            ' bRes holds only the result from the last interface that sent, so with several
            ' interfaces this log line reflects that one send alone.
            Util.LogDebug("Broadcast ALL_LIGHTS sent to " & NodeList.Length.ToString & " nodes, transmission " & Util.IIf(bRes, "was completed successfully.", "failed."), Nothing, "")
        Else
            ' A multicast is only used for two or more nodes. A single node gets just the
            ' individual send below.
            If NodeList.Length > 1 Then
                Dim nZO() As ZW_ConstantsEnums.ZWAPINodes = MatchNodesToZWAPI(NodeList)
                If Not (nZO Is Nothing) Then
                    If (nZO.Length > 0) Then
                        For iO As Integer = 0 To nZO.Length - 1
                            If nZO(iO).ZWAPI IsNot Nothing Then
                                If nZO(iO).colNodes.Count > 0 Then
                                    ' The count passed is the number of nodes grouped under this
                                    ' interface, cast to Byte, and it matches the array sent
                                    ' alongside it.
                                    nZO(iO).ZWAPI.MASTER_Send_Multicast(CByte(nZO(iO).colNodes.Count), nZO(iO).colNodes.ToArray, Data, ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, False)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If

        Dim sError As String = ""
        Dim FailCount As Integer = 0
        Dim iNode As Integer = 0

        For Each N As Byte In NodeList
            ' The interface is looked up per node in MyNetwork's HomeID. The first node without
            ' one ends the method with -1, and nodes later in the list are not sent anything.
            lclZWAPI = DM.GetNodeIF(N, MyNetwork.HomeID)
            If lclZWAPI Is Nothing Then
                Util.LogDebug("HomeSeer cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.", Nothing, "")
                Util.LogError("HomeSeer cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.", Nothing, "")
                Return -1
            End If

            If lclZWAPI.MASTER_Send_Data(N, -1, Data, False, 0, Nothing, FunctionID, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                ' FailCount counts downward, so any failure makes it negative. Example: nodes {5,
                ' 9} with node 9 failing gives FailCount -1 and sError "9", and the method returns
                ' -1.
                FailCount -= 1
                If sError.Trim = "" Then
                    sError = N.ToString
                Else
                    sError &= ", " & N.ToString
                End If
            End If
        Next

        If FailCount < 0 Then
            Util.LogError("Failed sending Z-Wave command to some nodes of a multi-node ""All"" command.  Failed to send to: " & sError, Nothing, "")
            Return -1
        End If

        Return 0
    End Function

#End Region

    Friend Function XDS_Security_Add_Node(ByVal NodeID As Integer) As Boolean
        ' This function is called when it is determined that a device will need to be added with the security scheme enabled.  This function
        ' completes the security exchange required for a secure node to join a network, thus this function is common to both adding a secure node
        ' to the network as well as possibly resynchronizing a secure node (which must re-add to the network.)

        Try
            Dim lclZWAPI As ZWaveAPI = Nothing
            lclZWAPI = DM.GetNodeIF(CByte(NodeID), MyNetwork.HomeID)

            ' A node whose LocalRoot already has SecuritySchemeDone is treated as secured and
            ' returns True without sending anything.
            If (Not lclZWAPI.LocalRoot(NodeID) Is Nothing) AndAlso (lclZWAPI.LocalRoot(NodeID).SecuritySchemeDone) Then Return True

            ' 2 - parent sends SECURITY_SCHEME_GET action frame (secure_add_start_flag)
            If lclZWAPI.App.SECURITY_SECURITY_SCHEME_GET(NodeID) = False Then
                Util.LogError("Z-Wave was unable to negotiate a compatible security scheme with node " & NodeID.ToString, Nothing, "")
                Return False
            End If

            ' 3 - if negotiating the security scheme worked, then parent sends NETWORK_KEY_SET (secure_startkey_flag)
            lclZWAPI.NetworkKeyVerifyReceived = False
            ' The flag is cleared before the key is sent, so a verify left over from an earlier
            ' exchange cannot satisfy the wait below. A TRANSMIT_COMPLETE_NOROUTE status is
            ' accepted the same as OK.
            Select Case lclZWAPI.NetworkKeySet(CByte(NodeID))
                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                    ' continue
                Case Else
                    Util.LogError("Node " & NodeID.ToString & " did not receive or accept our network security key - cannot continue.", Nothing, "")
                    Return False
            End Select

            ' 4 - parent receives NETWORK_KEY_VERIFY (secure_add_end_flag and security_inclusion_flag)
            Dim stpWatch As New Stopwatch()
            stpWatch.Start()
            ' Polls every 100 ms for up to about 10 seconds. The flag is only read here, so it has
            ' to be set elsewhere when the node's NETWORK_KEY_VERIFY arrives.
            Do
                Util.DoWait(100.0)
            Loop While Not lclZWAPI.NetworkKeyVerifyReceived And stpWatch.Elapsed.TotalSeconds < 10
            If lclZWAPI.NetworkKeyVerifyReceived Then
                Util.LogInfo("Security device (Node " & NodeID.ToString & ") is verified as operating securely in this network.", Nothing, "")
            Else
                ' A timeout returns False without logging, unlike the earlier failure paths.
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including one from a failed interface lookup, is logged with Util.Erl
            ' and reported as False.
            Util.LogError("Exception adding secure node (" & Util.Erl.ToString & "): " & ex.Message, Nothing, "")
            Return False
        End Try

        Return True
    End Function

    Friend Function Valid_Device_Command_Class(ByVal ZWCC As Zensys.ZWave.CommandClasses.Types) As Boolean
        ' Passes the decision straight to CCUse.IsDevice.
        Return CCUse.IsDevice(ZWCC)
    End Function

    Friend Sub CheckPairs(ByRef zd As clsZWaveDevice)
        Try

            If (zd Is Nothing) Then Exit Sub
            If (zd.HSDV Is Nothing) Then Exit Sub

            ' Only a device for which DeviceVSP_CountAll reports no pairs is passed to
            ' Devices_92_VSVG_Pairs. Devices that already have pairs are not changed, and any
            ' exception is ignored.
            Dim pairs As Integer = hs.DeviceVSP_CountAll(zd.dvRef)
            If pairs < 1 Then
                Devices_92_VSVG_Pairs(zd)
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region
#End Region

End Class
End Namespace
