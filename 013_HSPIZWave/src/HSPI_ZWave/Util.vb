' Helpers for the Z-Wave plug-in: rebuilding an internal Z-Wave node from the plug-in data stored
' on a HomeSeer device, re-saving that data for every known device, and converting four-byte home
' IDs to and from their string forms. CreateZWDeviceFromHSInfo depends on HomeIDRawFromString and
' ValidHomeID to check the network before it touches the data manager DM, then writes both the
' device and its network to the database. SaveAllDevicePeds reports progress only through fields
' on ConfigWebPage. The remaining functions make random transaction stamps and device refs, and
' read Z-Wave.ini through the HomeSeer interface hs.
Imports System.Net.Sockets
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data.SQLite


Namespace HSPI_ZWave
Partial Module Util

#Region "HS Device / Node Routines"
    ''' <summary>
    ''' Rebuilds a clsZWaveDevice and its node root from the named plug-in data on a HomeSeer
    ''' device, registers it with DM and saves it. Returns True only if the device was added and
    ''' saved; every validation failure or exception returns False after logging.
    ''' </summary>
    Private Function CreateZWDeviceFromHSInfo(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        Dim PEDDV As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
        Dim keys() As String

        Try

            PEDDV = dv.PlugExtraData_Get(hs)

            If PEDDV Is Nothing Then Return False

            ' A device with fewer than 20 named entries is rejected before any key is read.
            If PEDDV.NamedCount < 20 Then Return False

            keys = Nothing
            keys = PEDDV.GetNamedKeys

            If keys Is Nothing OrElse keys.Count < 2 Then Return False

            ' Both required keys are looked up in lowercase form against the list returned by
            ' GetNamedKeys.
            If Not keys.Contains("HomeID".ToLower) Then Return False
            If Not keys.Contains("Node_ID".ToLower) Then Return False

            Dim Home_ID As String = ""
            Dim NodeID As Byte = 0
            Dim Home_ID_Raw(3) As Byte
            Try
                ' An unreadable Node_ID does not abort; the node number falls back to 0 and the
                ' rebuild continues with it.
                NodeID = CByte(PEDDV.GetNamed("Node_ID"))
            Catch Ex As Exception
                NodeID = 0
            End Try
            Home_ID = PEDDV.GetNamed("HomeID").ToString

            ' The stored home ID must be exactly eight characters, two hex digits per byte, before
            ' it is converted and validated.
            If Home_ID.Trim.Length <> 8 Then Return False
            Home_ID_Raw = HomeIDRawFromString(Home_ID)
            If Not (ValidHomeID(Home_ID_Raw)) Then Return False

            ' A missing network is created here so that the node has a parent network to attach
            ' to.
            If Not (DM.Network_Exists(Home_ID)) Then
                Dim strS As String = "Z-Wave is creating an internal node structure from information in a HomeSeer device, but the network referenced in the device is not currently active in Z-Wave (" & Home_ID & ")."
                LogWarning(strS)

                Try
                    If Not (DM.Network_Add_New(Home_ID_Raw)) Then
                        strS = "Cannot recreate a node from the HomeSeer device - creation of the network failed."
                        LogError(strS)
                        Return False
                    End If
                Catch Ex As Exception
                    ' If creating the network throws, the rebuild goes on only when the network
                    ' exists afterwards anyway.
                    Try
                        If Not (DM.Network_Exists(Home_ID)) Then Return False
                    Catch
                    End Try
                End Try
            End If

            Dim NET As clsZWNetwork_V3dot0 = Nothing
            Try
                NET = DM.Network_Get_30(Home_ID)
            Catch Ex As Exception
                NET = Nothing
            End Try
            If NET Is Nothing Then
                Dim strS As String = "Cannot recreate a node from the HomeSeer device - failed to retrieve the network after creating it."
                LogError(strS)
                Return False
            End If

            Dim Nrt As clsZWaveRoot_3dot0 = Nothing
            Dim NrtExist As Boolean = False
            ' An existing root for this node is reused; NrtExist records this so that it is not
            ' written back into the network later.
            If NET.ZWRoot(NodeID) Is Nothing Then
                Try
                    Nrt = New clsZWaveRoot_3dot0(NodeID, Home_ID_Raw)
                Catch Ex As Exception
                    Nrt = Nothing
                End Try
            Else
                Nrt = NET.ZWRoot(NodeID)
                NrtExist = True
            End If
            If Nrt Is Nothing Then
                Dim strS As String = "Cannot recreate a node from the HomeSeer device - creation of the node root failed."
                LogError(strS)
                Return False
            End If

            Dim ND As clsZWaveDevice = Nothing
            Try
                ND = New clsZWaveDevice(Home_ID_Raw, NodeID, dv.Ref(Nothing))
            Catch Ex As Exception
                ND = Nothing
            End Try
            If ND Is Nothing Then
                Dim strS As String = "Cannot recreate a node from the HomeSeer device - creation of the node object failed."
                LogError(strS)
                Return False
            End If

            ' Each optional field has its own Try block, so a missing or unconvertible value
            ' leaves that field at its default and does not stop the rebuild.
            Try
                ND.ZWData.Relationship = CInt(PEDDV.GetNamed("Relationship"))
            Catch Ex As Exception
            End Try
            Try
                Nrt.BasicType = CByte(PEDDV.GetNamed("BasicType"))
            Catch Ex As Exception
            End Try
            Try
                Nrt.Capability = CByte(PEDDV.GetNamed("Capability"))
            Catch Ex As Exception
            End Try
            Try
                Nrt.GenericType = CByte(PEDDV.GetNamed("GenericType"))
            Catch Ex As Exception
            End Try
            Try
                Nrt.Security = CByte(PEDDV.GetNamed("Security"))
            Catch Ex As Exception
            End Try
            Try
                Nrt.SpecificType = CByte(PEDDV.GetNamed("SpecificType"))
            Catch Ex As Exception
            End Try
            Try
                ' The four command class lists are stored on the network, indexed by node, not on
                ' the device object.
                NET.Classes_Controlled(NodeID) = PEDDV.GetNamed("Classes_Controlled")
            Catch Ex As Exception
            End Try
            Try
                NET.Classes_Controlled_Secure(NodeID) = PEDDV.GetNamed("Classes_Controlled_Secure")
            Catch Ex As Exception
            End Try
            Try
                NET.Classes_Supported(NodeID) = PEDDV.GetNamed("Classes_Supported")
            Catch Ex As Exception
            End Try
            Try
                NET.Classes_Supported_Secure(NodeID) = PEDDV.GetNamed("Classes_Supported_Secure")
            Catch Ex As Exception
            End Try


            ' When the new device object does not resolve a root, the root is also placed in the
            ' controller's LocalRoot table for this node.
            If ND.ZWRoot Is Nothing Then
                Try
                    NET.gZWave.ZWMain.LocalRoot(NodeID) = Nrt
                Catch Ex As Exception

                End Try
            End If

            If Not NrtExist Then
                NET.ZWRoot(NodeID) = Nrt
            End If

            ' The node data object is required by everything below, so its absence aborts the
            ' rebuild.
            If ND.ZWData Is Nothing Then

                Dim strS As String = "Cannot recreate a node from the HomeSeer device - creation of the node DATA object failed."
                LogError(strS)
                Return False
            End If

            ' Unlike the optional fields above, any exception in this block aborts the whole
            ' rebuild and returns False.
            Try
                ND.ZWData.CCBasic = PEDDV.GetNamed("CCBasic")
                ND.ZWData.ccs_Scale = PEDDV.GetNamed("ccs_Scale")
                ND.ZWData.ccs_SubType = PEDDV.GetNamed("ccs_SubType")
                ND.ZWData.ccs_Type = PEDDV.GetNamed("ccs_Type")
                ND.ZWData.CommandClass = PEDDV.GetNamed("CommandClass")
                ND.ZWData.CommandClass_Instance = PEDDV.GetNamed("CommandClass_Instance")
                ND.ZWData.CommandClass_Version = PEDDV.GetNamed("CommandClass_Version")
                Try
                    ' The command class version is also recorded on the network, keyed by node and
                    ' command class. A failure here is ignored.
                    NET.CCVersion(ND.Node_ID, ND.ZWData.CommandClass) = ND.ZWData.CommandClass_Version
                Catch Ex As Exception

                End Try
                ND.ZWData.GotCCVersion = PEDDV.GetNamed("GotCCVersion")
                ND.ZWRoot.Manufacturer_ID = PEDDV.GetNamed("Manufacturer_ID")
                ND.ZWRoot.Manufacturer_Prod_ID = PEDDV.GetNamed("Manufacturer_Prod_ID")
                ND.ZWRoot.Manufacturer_Prod_Type = PEDDV.GetNamed("Manufacturer_Prod_Type")
                Dim tmpBa() As Byte = Nothing
                tmpBa = PEDDV.GetNamed("Multi_Channel_Endpoint_Caps")
                Dim MCP As New List(Of Class_NoObfuscation.MCPacket)
                If Not tmpBa Is Nothing Then
                    ' Blobs of five bytes or fewer are skipped, leaving the root's existing value.
                    ' If deserialization throws, MCP is set to Nothing and that Nothing is still
                    ' assigned.
                    If tmpBa.Length > 5 Then
                        Try
                            DeSerializeObject(tmpBa, MCP, "[CFHS(A)]", False)
                        Catch Ex As Exception
                            MCP = Nothing
                        End Try
                        ND.ZWRoot.Multi_Channel_Endpoint_Caps = MCP
                    End If
                End If
                tmpBa = Nothing
                tmpBa = PEDDV.GetNamed("Multi_Instance_Info")
                Dim MIP As Class_NoObfuscation.MIPacket = Nothing
                If Not (tmpBa Is Nothing) Then
                    If tmpBa.Length > 5 Then
                        Try
                            DeSerializeObject(tmpBa, MIP, "[CFHS(B)]", False)
                        Catch Ex As Exception
                            MIP = Nothing
                        End Try
                        ND.ZWRoot.Multi_Instance_Info = MIP
                    End If
                End If
                Try
                    ND.ZWRoot.Node_Version_Info._App = PEDDV.GetNamed("Node_Version_App")
                    ND.ZWRoot.Node_Version_Info._AppString = PEDDV.GetNamed("Node_Version_AppString")
                    ' If no application version text was stored, the numeric application version
                    ' is used as its text.
                    If ND.ZWRoot.Node_Version_Info._AppString = "" Then ND.ZWRoot.Node_Version_Info._AppString = ND.ZWRoot.Node_Version_Info._App.ToString
                    ND.ZWRoot.Node_Version_Info._LibType = PEDDV.GetNamed("Node_Version_LibType")
                    ND.ZWRoot.Node_Version_Info._ZWave = PEDDV.GetNamed("Node_Version_ZWave")
                    ND.ZWRoot.Node_Version_Info._Hardware = PEDDV.GetNamed("Node_Version_Hardware")
                    ND.ZWRoot.Node_Version_Info._Firm_Sub_0 = PEDDV.GetNamed("Node_Version_Firm_Sub_0")
                    ND.ZWRoot.Node_Version_Info._Firm_Sub_1 = PEDDV.GetNamed("Node_Version_Firm_Sub_1")
                    ND.ZWRoot.Node_Version_Info._Firm_Sub_2 = PEDDV.GetNamed("Node_Version_Firm_Sub_2")
                Catch Ex As Exception

                End Try
                ' A zero Z-Wave library version means the split version fields were not stored, so
                ' both versions are derived from the single Node_Version string instead.
                If ND.ZWRoot.Node_Version_Info._ZWave = 0 Then
                    Dim strTmp As String = ""
                    strTmp = PEDDV.GetNamed("Node_Version")
                    If Not strTmp Is Nothing AndAlso Not String.IsNullOrEmpty(strTmp.Trim) Then

                        ND.ZWRoot.Node_Version_Info._ZWave = ZWave_Lib_Version(strTmp)
                        ND.ZWRoot.Node_Version_Info._App = ZWave_App_Version(strTmp)
                    End If
                End If
                tmpBa = Nothing
                tmpBa = PEDDV.GetNamed("PollChanges")
                Dim PCL As New List(Of Class_NoObfuscation.PollChange)
                If Not (tmpBa Is Nothing) Then
                    If tmpBa.Length > 5 Then
                        Try
                            DeSerializeObject(tmpBa, PCL, "[CFHS(C)]", False)
                        Catch Ex As Exception
                            PCL = Nothing
                        End Try
                        ND.ZWData.PollChanges = PCL
                    End If
                End If

                ND.ZWData.PollRate = PEDDV.GetNamed("PollRate")
                tmpBa = Nothing
                tmpBa = PEDDV.GetNamed("Scene")
                ' The scene is only assigned when deserialization succeeds, so a bad blob keeps
                ' the device's current scene rather than clearing it.
                Dim Scn As New clsZWScene(Home_ID_Raw)
                If Not tmpBa Is Nothing Then
                    If tmpBa.Length > 5 Then
                        Try
                            DeSerializeObject(tmpBa, Scn, "[CFHS(D)]", False)
                        Catch Ex As Exception
                            Scn = Nothing
                        End Try
                        If Not Scn Is Nothing Then
                            ND.ZWData.Scene = Scn
                        End If
                    End If
                End If

                ND.ZWData.Scene_Button = PEDDV.GetNamed("Scene_Button")
                ND.ZWData.Support_Byte = PEDDV.GetNamed("Support_Byte")
                ND.ZWData.Support_UShort = PEDDV.GetNamed("Support_UShort")
                tmpBa = Nothing
                tmpBa = PEDDV.GetNamed("WakeUp_Support")
                Dim WUS As New ZW_ConstantsEnums.strWakeUp_Supported
                If Not tmpBa Is Nothing Then
                    If tmpBa.Length > 5 Then
                        Try
                            DeSerializeObject(tmpBa, WUS, "[CFHS(E)]", False)
                        Catch Ex As Exception
                            WUS = Nothing
                        End Try
                        ND.ZWRoot.WakeUp_Support = WUS
                    End If
                End If

            Catch ex As Exception
                'An Exception Occured trying to populate the node data object
                Dim strS As String = "Cannot recreate a node from the HomeSeer device - population of the node DATA object failed. (" & ex.Message & ")"
                LogError(strS)
                Return False
            End Try

            ' ZWPlusInfo is read outside the main block, so a missing value does not fail the
            ' rebuild.
            Try
                ND.ZWRoot.ZWPlusInfo = PEDDV.GetNamed("ZWPlusInfo")
            Catch Ex As Exception
            End Try

            ' Device_Add returning False is logged as a possible duplicate device ref, and the
            ' rebuild ends.
            If Not (DM.Device_Add(ND)) Then

                Dim strS As String = "ERROR: Newly created device (" & DeviceName(ND) & " failed to be added to the data manager, potential duplicate Ref=" & ND.dvRef.ToString
                LogError(strS)
                Return False
            End If

            If Not ND.HSDV Is Nothing Then
                ' The plug-in data is written back onto the HomeSeer device now linked to the new
                ' object.
                ND.HSDV.PlugExtraData_Set(hs) = PEDDV
            End If

            ' The device is saved under its device ref and the network under ref 0. Both saves run
            ' only after DM has accepted the device.
            DoDBConfigItem(DBDoWhat.SaveZWDevice, ND, ND.dvRef)
            DoDBConfigItem(DBDoWhat.SaveZWNetwork, NET, 0)

        Catch ex As Exception

            ' Any unexpected exception is logged as a warning rather than an error and returns
            ' False.
            Dim strS As String = "Exception loading Z-Wave device information from the HomeSeer device: " & ex.Message
            LogWarning(strS)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Resave all dev 98 data for all devices. Usec when we change the database
    ''' </summary>
    Friend Function SaveAllDevicePeds(Optional onShutdown As Boolean = False) As Boolean
        ConfigWebPage.resave_ped_result = ""

        ' DM is read into a local once, so the whole pass works with a single data manager
        ' reference.
        Dim l_DM = DM
        If l_DM Is Nothing Then
            ConfigWebPage.resave_ped_in_progress = False
            Return True
        End If

        Dim devs As IEnumerable(Of clsZWaveDevice) = l_DM.Device_Get_All

        If devs Is Nothing Then
            ConfigWebPage.resave_ped_in_progress = False
            Return True
        End If

        Try
            ' A device without an API or clsZwave is logged and skipped, and the loop continues
            ' with the remaining devices.
            For Each one_device In devs
                Dim ZW As clsZwave = one_device?.API?.gZWave
                If ZW Is Nothing Then
                    LogDebug( String.Format( "Can't save PED for device {0} : API or clsZwave is NOTHING", one_device.dvRef) )
                    ConfigWebPage.resave_ped_result = String.Format("Can't save PED for device {0} : API or clsZwave is NOTHING", one_device.dvRef)
                Else
                    ' Saving is delegated to the device's own clsZwave instance, and onShutdown is
                    ' passed through unchanged.
                    ZW.Devices_98_SaveHSDeviceData(one_device, onShutdown)
                End If
            Next
        Catch ex As Exception
            LogDebug(String.Format("Error while resaving device PEDs : {0}", ex.Message))
            ConfigWebPage.resave_ped_result = String.Format("Error while resaving device PEDs : {0}", ex.Message)
            ConfigWebPage.resave_ped_in_progress = False
            Return False
        End Try

        ConfigWebPage.resave_ped_in_progress = False
        Return True
    End Function

#End Region

#Region "Database Transaction IDs"

    ''' <summary>
    ''' Builds a text stamp from the current time, to the ten-thousandth of a second, followed by a
    ''' random number from 0 to 9999. The "####" format gives an empty string when the random number
    ''' is 0, so the suffix ranges from zero to four characters.
    ''' </summary>
    Friend Function GTS() As String
        Randomize()
        GTS = Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & Format(CInt(9999.0F * Rnd()), "####")
    End Function

    ''' <summary>
    ''' Keeps only the low eight bits of the integer, so it never overflows the Byte conversion: 300
    ''' gives 44 and -1 gives 255.
    ''' </summary>
    Friend Function CITB(ByVal i As Integer) As Byte
        CITB = CByte(i And 255)
    End Function

#End Region

#Region "Device Misc Functions"

    ''' <summary>
    ''' Picks random refs until HomeSeer reports that no device uses one. Int(9999 * Rnd() + 1)
    ''' falls in 1 to 9999, and 1 is also skipped, so results run from 2 to 9999.
    ''' </summary>
    Friend Function GenDevRef() As Integer
        Dim TempRef As Integer

        Do
            Randomize()
            TempRef = CInt(Int(9999 * Rnd() + 1))
            If TempRef = 0 Or TempRef = 1 Then Continue Do
            If Not hs.DeviceExistsRef(TempRef) Then Exit Do
        Loop
        Return TempRef

    End Function
#End Region

#Region "INI File and Settings File Utilities"
    ''' <summary>
    ''' Joins four bytes as eight uppercase hex characters without separators, e.g. {&amp;HC1,
    ''' &amp;H2A, 0, 5} gives "C12A0005". A null input or any length other than 4 returns an empty
    ''' string.
    ''' </summary>
    Friend Function HomeIDRawToString(ByVal HIDRaw() As Byte) As String
        If HIDRaw Is Nothing Then Return ""
        If HIDRaw.Length <> 4 Then Return ""

        HomeIDRawToString = ""
        For Ptr As Integer = 0 To 3
            ' The first byte always starts the string; each later byte is appended, and
            ' ToString("x2") keeps leading zeros, so the output is always eight characters.
            If HomeIDRawToString.Trim = "" Then
                HomeIDRawToString = HIDRaw(Ptr).ToString("x2").ToUpper
            Else
                HomeIDRawToString = HomeIDRawToString & HIDRaw(Ptr).ToString("x2").ToUpper
            End If
        Next
        HomeIDRawToString = HomeIDRawToString.ToUpper
    End Function

    ''' <summary>
    ''' Same conversion as HomeIDRawToString, but with a dash between bytes, e.g. {&amp;HC1,
    ''' &amp;H2A, 0, 5} gives "C1-2A-00-05".
    ''' </summary>
    Friend Function HomeIDRawToINIString(ByVal HIDRaw() As Byte) As String
        If HIDRaw Is Nothing Then Return ""
        If HIDRaw.Length <> 4 Then Return ""

        HomeIDRawToINIString = ""
        For Ptr As Integer = 0 To 3
            If HomeIDRawToINIString.Trim = "" Then
                HomeIDRawToINIString = HIDRaw(Ptr).ToString("x2").ToUpper
            Else
                HomeIDRawToINIString = HomeIDRawToINIString & "-" & HIDRaw(Ptr).ToString("x2").ToUpper
            End If
        Next
        HomeIDRawToINIString = HomeIDRawToINIString.ToUpper
    End Function

    ''' <summary>
    ''' Parses the dashed form back into four bytes. Every failure, including null, blank, no dash,
    ''' a part count other than four, an empty part or invalid hex, returns four zero bytes rather
    ''' than throwing.
    ''' </summary>
    Friend Function HomeIDRawFromINIString(ByVal sIN As String) As Byte()

        Dim tmp(3) As Byte
        If sIN Is Nothing Then Return tmp
        If String.IsNullOrEmpty(sIN.Trim) Then Return tmp
        If Not sIN.Contains("-") Then Return tmp

        Dim sPTR() As String = Nothing

        ' Exactly four dash-separated parts are needed, so "C1-2A-00" or "C1-2A-00-05-FF" both
        ' return zeros.
        sPTR = Split(sIN, "-")
        If sPTR Is Nothing Then Return tmp

        If sPTR.Length <> 4 Then Return tmp

        'Check For Bad Chars in HEX
        Try
            For ptr As Integer = 0 To 3
                If sPTR(ptr) Is Nothing Then
                    tmp = {0, 0, 0, 0}
                    Return tmp
                End If
                If String.IsNullOrEmpty(sPTR(ptr).Trim) Then
                    tmp = {0, 0, 0, 0}
                    Return tmp
                End If
            Next
        Catch ex As Exception
            tmp = {0, 0, 0, 0}
            Return tmp
        End Try
        Try
            For ptr As Integer = 0 To 3
                ' Each trimmed part is parsed as hex. A part such as "1FF" overflows a Byte and
                ' makes the whole result zeros, not a partial value.
                tmp(ptr) = Byte.Parse(sPTR(ptr).Trim, System.Globalization.NumberStyles.HexNumber)
            Next
        Catch
            tmp = {0, 0, 0, 0}
            Return tmp
        End Try
        Return tmp

    End Function

    ''' <summary>
    ''' Parses the undashed eight-character form used by CreateZWDeviceFromHSInfo into four bytes.
    ''' Like the dashed version, it returns four zero bytes on any failure instead of throwing.
    ''' </summary>
    Friend Function HomeIDRawFromString(ByVal sIN As String) As Byte()

        Dim tmp(3) As Byte
        If sIN Is Nothing Then Return tmp
        If String.IsNullOrEmpty(sIN.Trim) Then Return tmp
        ' Only a trimmed length of exactly eight is accepted, one pair of hex digits per byte.
        If sIN.Trim.Length <> 8 Then Return tmp

        Dim sPTR(3) As String
        Dim i1, i2 As Integer
        i2 = 0
        ' i2 holds the previous i1, so the Mid start positions are 1, 3, 5 and 7. "C12A0005"
        ' splits into "C1", "2A", "00" and "05".
        For i1 = 1 To 4
            sPTR(i1 - 1) = Mid(sIN, i1 + i2, 2)
            i2 = i1
        Next

        Try
            For Ptr As Integer = 0 To 3
                If sPTR(ptr) Is Nothing Then
                    tmp = {0, 0, 0, 0}
                    Return tmp
                End If
                If String.IsNullOrEmpty(sPTR(ptr).Trim) Then
                    tmp = {0, 0, 0, 0}
                    Return tmp
                End If
            Next
        Catch
            tmp = {0, 0, 0, 0}
            Return tmp
        End Try

        Try
            For Ptr As Integer = 0 To 3
                ' Any pair that is not valid hex, such as "G1", sets all four bytes back to zero.
                tmp(ptr) = Byte.Parse(sPTR(ptr).Trim, System.Globalization.NumberStyles.HexNumber)
            Next
        Catch ex As Exception
            tmp = {0, 0, 0, 0}
            Return tmp
        End Try

        Return tmp

    End Function

    ''' <summary>
    ''' Reads a value from Z-Wave.ini through hs. A null section or key returns an empty string, a
    ''' blank one returns the default, and a null default becomes empty. Only Section is trimmed
    ''' before the lookup; Key is passed unchanged.
    ''' </summary>
    Friend Function GetINISetting(Section As String, Key As String, DefaultValue As String) As String
        'Same as the HS Function Except We Clean the Strings First
        If Section Is Nothing Then Return ""
        If Key Is Nothing Then Return ""
        If DefaultValue Is Nothing Then DefaultValue = ""
        If String.IsNullOrEmpty(Section.Trim) Then Return DefaultValue
        If String.IsNullOrEmpty(Key.Trim) Then Return DefaultValue
        If hs Is Nothing Then Return ""

        Return hs.GetINISetting(Section.Trim, Key, DefaultValue, "Z-Wave.ini")

    End Function

    ''' <summary>
    ''' Returns an empty string for a null or blank section, or when hs is not yet set. Otherwise
    ''' returns the whole trimmed section from Z-Wave.ini.
    ''' </summary>
    Friend Function GetINISection(Section As String) As String
        'Same as the HS Function Except We Clean the Sections First
        If Section Is Nothing Then Return ""
        If String.IsNullOrEmpty(Section.Trim) Then Return ""

        If hs Is Nothing Then Return ""
        Return hs.GetINISection(Section.Trim, "Z-Wave.ini")

    End Function

#End Region

End Module
End Namespace
