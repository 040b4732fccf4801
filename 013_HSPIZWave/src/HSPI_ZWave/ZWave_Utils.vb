' Gathers shared Z-Wave helpers for the plug-in: functions that turn enum and byte values into
' display text, decoders that split raw command-class report frames into values, units and
' supported-feature lists, and checks on node IDs, home IDs and devices. Each report decoder first
' checks the leading header bytes, then hands the value bytes to ZWave_Bytes_to_Value and scales
' the result by the reported precision. Two module-level tables are filled lazily from embedded
' data resources on first use: ZWVers, which both Translate_ZW_Lib_Num overloads read, and
' SimpleAVCommands, which Process_SimpleAVCommands fills. The device helpers use the device
' manager DM and the HomeSeer association lists to walk from a root device to its endpoint
' children.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports HomeSeerAPI
Imports System.Threading
Imports System.Web
Imports Scheduler
Imports HSCF
Imports System.Text
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
#Disable Warning IDE1006 ' Naming Styles
Module ZWave_Utils
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Library-version table keyed by the text of the ZDK column of each data line, such as "3.40".
    ''' It stays Nothing until a Translate_ZW_Lib_Num overload loads it, and both overloads treat a
    ''' table with ten or fewer entries as not loaded and rebuild it.
    ''' </summary>
    Private ZWVers As SortedList
    ''' <summary>
    ''' Simple AV command records keyed by the command number in the first field of each data line.
    ''' TryAdd on this dictionary reports a repeated number instead of throwing.
    ''' </summary>
    Friend SimpleAVCommands As ConcurrentDictionary(Of Integer, clsSimpleAVCommandRec)

    ''' <summary>
    ''' Walks the dot-separated parts of the first version, compares each part as an integer with
    ''' the part at the same position in the second version, and stops at the first difference.
    ''' Example: "1.10.0" against "1.9.5" gives 1 at the second part, because 10 is greater than 9
    ''' as a number, where a text compare would rank it lower.
    ''' </summary>
    Friend Function CompareFileVersion(ByRef strFileVersion1 As String, ByRef strFileVersion2 As String) As Short
        'Function returns -1 if File 2 Version is newer, 1 if File 1 version is newer, and 0 otherwise
        'Use CompareFileVersion(UserString,File2version) <=0 to confirm UserString is newer than File2version
        Dim i As Short
        Dim result = 0
        Dim nSplit1() As String = Split(strFileVersion1, ".")
        Dim nSplit2() As String = Split(strFileVersion2, ".")
        ' The loop runs over the parts of the first version only, so the second version must have
        ' at least as many parts. Every part must parse as an integer, or Convert.ToInt32 throws
        ' to the caller.
        For i = 0 To CShort(UBound(nSplit1, 1))
            If Convert.ToInt32(nSplit1(i)) > Convert.ToInt32(nSplit2(i)) Then result = 1
            If Convert.ToInt32(nSplit1(i)) < Convert.ToInt32(nSplit2(i)) Then result = -1
            If Not (result = 0) Then Exit For
        Next
        If result = 0 AndAlso UBound(nSplit2) > UBound(nSplit1) AndAlso Not (Convert.ToInt32(nSplit2(UBound(nSplit2))) = 0) Then result = -1
        Return result
    End Function

    ''' <summary>
    ''' Builds a label of the form category, colon, detail from the two profile bytes of an
    ''' association group info record. The most significant byte picks the category. The detail
    ''' family is chosen from the first 14 characters of the least significant byte's enum member
    ''' name.
    ''' </summary>
    Friend Function AGI_Profile(ByVal Profile_MS As ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS, ByVal Profile_LS As ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS) As String
        Dim sMS As String = ""
        Dim sLS As String = ""
        Select Case Profile_MS
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_GENERAL
                sMS = "General:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_CONTROL
                sMS = "Control:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_SENSOR
                sMS = "Sensor:"
            Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_MS.AGI_PROFILE_NOTIFICATION
                sMS = "Notification:"
            Case Else
                sMS = "(Unknown Error):"
        End Select
        ' Example: PROFILE_NOTIFICATION_EMERGENCY cut to 14 characters is "PROFILE_NOTIFI", so the
        ' notification branch strips the prefix and the detail becomes "EMERGENCY".
        Select Case Profile_LS.ToString.ToUpper.Substring(0, 14)
            Case "PROFILE_GENERA" 'ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_GENERAL_NON_INTEROPERABLE
                ' General members other than NA and Lifeline leave sLS empty, so the result is
                ' only the category, such as "General:".
                Select Case Profile_LS
                    Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_GENERAL_NA
                        sLS = "Not Specific"
                    Case ZW_ConstantsEnums.ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_GENERAL_LIFELINE
                        sLS = "Lifeline"
                End Select
            Case "PROFILE_CONTRO" 'ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_CONTROL_KEY01
                ' The detail number is the member's numeric value padded to two digits, so a value
                ' of 3 gives "Control Key 03".
                sLS = "Control Key " & Convert.ToInt16(CByte(Profile_LS)).ToString("00")
            Case "PROFILE_SENSOR" 'ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_SENSOR_TEMPERATURE
                ' Sensor and notification details reuse the member name with its family prefix
                ' removed and underscores turned into spaces. A member named PROFILE_SENSOR_X_Y
                ' would read "X Y".
                sLS = Profile_LS.ToString.Replace("PROFILE_SENSOR_", "").Replace("_", " ")
            Case "PROFILE_NOTIFI" 'ZW_ASSOCIATION_GRP_INFO_PROFILE_LS.PROFILE_NOTIFICATION_EMERGENCY
                sLS = Profile_LS.ToString.Replace("PROFILE_NOTIFICATION_", "").Replace("_", " ")
            Case Else
                ' Any other family prefix is shown with the member's full text, so unexpected
                ' profiles stay visible in the label.
                sLS = "(Unknown!=" & Profile_LS.ToString & ")"
        End Select
        Return sMS & sLS
    End Function

    ''' <summary>
    ''' Compares a raw role byte with the AssociationV2 role constants. Any value outside the five
    ''' listed roles reads "(Unknown)".
    ''' </summary>
    Friend Function ZWPlus_Role_Friendly(ByVal Role As Byte) As String
        Select Case Role
            Case AssociationV2.PlusRoleTypes.PLUS_ROLE_TYPE_CENTRAL_STATIC_CONTROLLER
                Return "Central Static Controller"
            Case AssociationV2.PlusRoleTypes.PLUS_ROLE_TYPE_PORTABLE_REPORTING_CONTROLLER
                Return "Portable Reporting Controller"
            Case AssociationV2.PlusRoleTypes.PLUS_ROLE_TYPE_PORTABLE_CONTROLLER
                Return "Portable Controller"
            Case AssociationV2.PlusRoleTypes.PLUS_ROLE_TYPE_SUB_STATIC_CONTROLLER
                Return "Sub-Static Controller"
            Case AssociationV2.PlusRoleTypes.PLUS_ROLE_TYPE_ALWAYS_ON_SLAVE
                Return "Always On Slave"
            Case Else
                Return "(Unknown)"
        End Select
    End Function

    ''' <summary>
    ''' Only the two listed node types get a name. Any other byte reads "(Unknown)".
    ''' </summary>
    Friend Function ZWPlus_Node_Friendly(ByVal Node As Byte) As String
        Select Case Node
            Case AssociationV2.PlusNodeTypes.PLUS_NODE_TYPE_ZWAVEPLUS_IP_ROUTER
                Return "ZWP for IP Gateway"
            Case AssociationV2.PlusNodeTypes.PLUS_NODE_TYPE_ZWAVEPLUS_NODE
                Return "ZWP Node"
            Case Else
                Return "(Unknown)"
        End Select
    End Function

    ''' <summary>
    ''' This is one of three library-to-text mappers in this module. This one calls None "(Unknown)"
    ''' and any value outside the enum "(Invalid)", while LibraryName and
    ''' Convert_ZW_Library_to_Friendly word the same cases differently.
    ''' </summary>
    Friend Function LibraryFriendly(ByVal Libr As Zensys.ZWave.Enums.Libraries) As String
        Select Case Libr
            Case Zensys.ZWave.Enums.Libraries.None
                Return "(Unknown)"
            Case Zensys.ZWave.Enums.Libraries.StaticController
                Return "Static Controller"
            Case Zensys.ZWave.Enums.Libraries.PortableController 'Portable Controller
                Return "Portable Controller"
            Case Zensys.ZWave.Enums.Libraries.EnhancedSlave 'Enhanced Routing Slave
                Return "Enhanced Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Slave 'Slave
                Return "Slave"
            Case Zensys.ZWave.Enums.Libraries.InstallerController 'Installer
                Return "Installer"
            Case Zensys.ZWave.Enums.Libraries.RoutingSlave 'Routing Slave
                Return "Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.BridgeController 'Bridge Controller
                Return "Bridge Controller"
            Case Else
                Return "(Invalid)"
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a node keeps its receiver on; DeviceCanBeAssociateDestination reaches this
    ''' through the network object before treating a device as a destination. The checks run in a
    ''' fixed order and the first decisive one wins: the special manufacturer pattern, the root's
    ''' non-listener flag, the controller's local record for the node, and finally the API's
    ''' listening flag.
    ''' </summary>
    Friend Function IsListener(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        ' A node with manufacturer ID -1 and with product type and product ID both 0 is accepted
        ' at once when its root lists all four of the association, mark, basic and
        ' multilevel-switch classes. Otherwise it goes on through the normal checks below.
        If zd.ZWRoot.Manufacturer_ID = -1 And zd.ZWRoot.Manufacturer_Prod_Type = 0 And
            zd.ZWRoot.Manufacturer_Prod_ID = 0 Then
            If zd.ZWRoot.CheckClass(CommandClasses.Types.ASSOCIATION) And
                zd.ZWRoot.CheckClass(CommandClasses.Types.MARK) And
                zd.ZWRoot.CheckClass(CommandClasses.Types.BASIC) And
                zd.ZWRoot.CheckClass(CommandClasses.Types.SWITCH_MULTILEVEL) Then Return True
        End If
        ' This flag on the root overrides the API's own listening report, so a node marked this
        ' way is never offered as a listener.
        If zd.ZWRoot.IgnorantNonListener Then Return False

        ' When the API holds a local record for the node and that record says the node does not
        ' exist, the node is refused before its listening flag is read.
        If zd.API IsNot Nothing AndAlso zd.API().LocalRoot(zd.Node_ID) IsNot Nothing Then
            If Not zd.API().LocalRoot(zd.Node_ID).Exists Then Return False
        End If

        ' The final answer is the API's per-node listening flag. Without an API the node cannot be
        ' asked, so the result is False.
        If zd.API Is Nothing Then Return False
        If Not zd.API.IsListening(zd.Node_ID) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Here None reads "None", and any value outside the enum reads "Unknown Library".
    ''' </summary>
    Friend Function LibraryName(ByVal LibIn As Libraries) As String
        Select Case LibIn
            Case Libraries.BridgeController
                Return "Bridge Controller"
            Case Libraries.PortableController
                Return "Portable Controller"
            Case Libraries.StaticController
                Return "Static Controller"
            Case Libraries.InstallerController
                Return "Installer"
            Case Libraries.None
                Return "None"
            Case Libraries.EnhancedSlave
                Return "Enhanced Slave"
            Case Libraries.Slave
                Return "Slave"
            Case Libraries.RoutingSlave
                Return "Routing Slave"
            Case Else
                Return "Unknown Library"
        End Select
    End Function

    ''' <summary>
    ''' Only a value equal to one of the five listed members gets a name. Anything else reads
    ''' "Unknown Capability".
    ''' </summary>
    Friend Function CapName(ByVal CapIn As ControllerCapabilities) As String
        Select Case CapIn
            Case ControllerCapabilities.ClearChannelPrimary
                Return "Real Primary"
            Case ControllerCapabilities.ClearChannelSecondary
                Return "Secondary"
            Case ControllerCapabilities.IsSUC
                Return "Is SUC"
            Case ControllerCapabilities.NodeServer
                Return "Node ID Server Present"
            Case ControllerCapabilities.UsesOtherNetwork
                Return "On Another Network"
            Case Else
                Return "Unknown Capability"
        End Select
    End Function

    ''' <summary>
    ''' There is no Case Else here. Values outside the eight listed roles fall out of the Select and
    ''' reach the final return.
    ''' </summary>
    Friend Function RoleName(ByVal RoleIn As ControllerRoles) As String
        Select Case RoleIn
            Case ControllerRoles.Inclusion
                Return "Inclusion"
            Case ControllerRoles.NodeIDServer
                Return "Node ID Server"
            Case ControllerRoles.None
                Return "None"
            Case ControllerRoles.OtherNetwork
                Return "Other Network"
            Case ControllerRoles.Primary
                Return "Real Primary"
            Case ControllerRoles.Secondary
                Return "Secondary"
            Case ControllerRoles.SIS
                Return "SIS"
            Case ControllerRoles.SUC
                Return "SUC"
        End Select
        Return "(Unknown)"
    End Function

    ''' <summary>
    ''' Turns a basic device type byte into words by removing the BASIC_TYPE_ prefix from the enum
    ''' member name and turning underscores into spaces, so a member BASIC_TYPE_A_B gives "A B". A
    ''' byte with no member comes back as its decimal text.
    ''' </summary>
    Friend Function BasicTypeName(ByVal bteIN As Byte) As String
        Try
            Dim bt As BasicDevices.Types = CType(bteIN, BasicDevices.Types)
            ' CType accepts any byte value, so a separate IsDefined check is needed to know
            ' whether a member name exists.
            If Not [Enum].IsDefined(GetType(BasicDevices.Types), bt) Then Return bteIN.ToString
            Return bt.ToString.Replace("BASIC_TYPE_", "").Replace("_", " ")
        Catch Ex As Exception
            Return bteIN.ToString
        End Try
    End Function

    ''' <summary>
    ''' Uses the same pattern as BasicTypeName, but with the GENERIC_TYPE_ prefix. Undefined bytes
    ''' and exceptions give the decimal text.
    ''' </summary>
    Friend Function GenericTypeName(ByVal bteIN As Byte) As String
        Try
            Dim gt As GenericDevices.Types = CType(bteIN, GenericDevices.Types)
            If Not [Enum].IsDefined(GetType(GenericDevices.Types), gt) Then Return bteIN.ToString
            Return gt.ToString.Replace("GENERIC_TYPE_", "").Replace("_", " ")
        Catch Ex As Exception
            Return bteIN.ToString
        End Try
    End Function

    ''' <summary>
    ''' A specific type byte only has meaning within its generic type, so the generic entry is found
    ''' by key first and its list of specific devices is then searched for ST. Every miss at either
    ''' level, and any exception, returns ST as decimal text, so callers always get something to
    ''' print.
    ''' </summary>
    Friend Function SpecificTypeName(ByVal GT As Byte, ByVal ST As Byte) As String
        Dim gd As GenericDevices.GenericDevice = Nothing
        Try
            gd = GenericDevices.FindByKey(GT)
            If gd Is Nothing Then Return ST.ToString
            Dim ss As GenericDevices.SpecificDevice() = gd.SpecificDevices.ToArray
            If ss Is Nothing Then Return ST.ToString
            If ss.Length < 1 Then Return ST.ToString
            For Each s1 As GenericDevices.SpecificDevice In ss
                ' The first specific device with a matching key wins, and its name loses the
                ' SPECIFIC_TYPE_ prefix and its underscores.
                If s1.Key = ST Then Return s1.Name.Replace("SPECIFIC_TYPE_", "").Replace("_", " ")
            Next
            Return ST.ToString
        Catch Ex As Exception
            Return ST.ToString
        End Try
    End Function

    'Meter Report Utility Functions
    Friend Function Firmware_Update_Status_Text(ByVal Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS) As String
        ' Maps the status of a firmware-update request report to user text. Uninitialized gives an
        ' empty string, so nothing shows before a report arrives, and values outside the enum read
        ' "Unknown".
        Select Case Status
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
                Return "Error Occurred"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Invalid_combination
                Return "MFG ID and Firmware ID combination invalid"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication 'Requires authentication
                Return "The button on the device may need to be pressed to start the update"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Valid_combination
                Return "MFG and Firmware IDs Valid, Update will Start"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized
                Return ""
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Completion messages are wrapped in HTML bold tags for display. Both unable-to-receive
    ''' statuses share one message, and Uninitialized or any unlisted status gives an empty string.
    ''' </summary>
    Friend Function Firmware_Update_Completion_Status_Text(ByVal Status As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS) As String
        Select Case Status
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.DoneUpdatingVersion
                Return "<b>Finished</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting
                Return "<b>Finished, device is restarting</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required
                Return "<b>Finished, device needs a manual restart</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Unable_to_recieve_no_checksum, FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Unable_to_recieve
                Return "<b>Unable to receive, may recover</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_Firmware_ID_Mismatch
                Return "<b>Firmware ID Mismatch</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_Firmware_Target_Mismatch
                Return "<b>Firmware Target Mismatch</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_Invalid_File_Header_Format
                Return "<b>Firmware Invalid File Header Format</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_Invalid_File_Header_Information
                Return "<b>Firmware Invalide File Header Information</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_Manufacturer_Mismatch
                Return "<b>Firmware Manufacturer Mismatch</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Insufficient_Memory
                Return "<b>Firmware Insufficient Memory in Target</b>"
            Case ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Estimates how long a network optimize should be given: 3.4 seconds per node plus 2 seconds
    ''' per beaming node, rounded to whole seconds, with a floor of 10. Example: 20 nodes with 3
    ''' beaming give 68 plus 6, which is 74 seconds; 2 nodes with none beaming give 6.8, which
    ''' rounds to 7 and is raised to 10.
    ''' </summary>
    Friend Function Get_Optimize_WaitTime(ByVal NodeCount As Integer, ByVal BeamingCount As Integer) As TimeSpan
        Try
            ' Two counts skip the formula. Zero nodes get a fixed 20 seconds, and more than 230
            ' nodes get a fixed 11 minutes 45 seconds.
            If NodeCount = 0 Then Return New TimeSpan(0, 0, 20)
            If NodeCount > 230 Then Return New TimeSpan(0, 11, 45)
            Dim TimeForAll As Double = NodeCount * 3.4
            TimeForAll += (BeamingCount * 2)
            Dim iVal As Integer = Convert.ToInt32(Math.Round(TimeForAll, 0))
            If iVal < 10 Then iVal = 10
            Return New TimeSpan(0, 0, iVal)
        Catch ex As Exception
            ' On any exception the error is logged and the two-minute default below is returned.
            LogError("Exception calculating Optimize time: " & ex.Message)
        End Try
        Return New TimeSpan(0, 2, 0)
    End Function

    ''' <summary>
    ''' Parses a comma-separated list of node IDs such as "3, 7,,12" into the bytes 3, 7 and 12.
    ''' Blank entries are skipped and spaces are trimmed. Null or blank input gives an empty list,
    ''' never Nothing.
    ''' </summary>
    Friend Function Convert_NodeList_String_to_Byte_List(ByVal NodeList As String) As List(Of Byte)
        Dim l As New List(Of Byte)
        If NodeList Is Nothing Then Return l
        If String.IsNullOrEmpty(NodeList.Trim) Then Return l
        Dim sNodes() As String
        Try
            sNodes = NodeList.Split(New [Char]() {","c})
        Catch ex As Exception
            sNodes = Nothing
        End Try
        Try
            If sNodes Is Nothing Then Return l
            If sNodes.Length < 1 Then Return l
            For Each s As String In sNodes
                If s Is Nothing Then Continue For
                If String.IsNullOrEmpty(s.Trim) Then Continue For
                ' Convert.ToByte throws on text that is not a whole number from 0 to 255. The
                ' outer Catch then ends the loop, so "3,abc,7" returns only 3 and every entry
                ' after the bad one is dropped.
                l.Add(Convert.ToByte(s.Trim))
            Next
        Catch ex As Exception
        End Try
        Return l
    End Function

    ''' <summary>
    ''' Decodes a name report frame into text. The low three bits of byte 2 choose the character
    ''' presentation, and the name bytes start at index 3. A frame shorter than four bytes, or one
    ''' whose first name byte is 0, gives an empty string.
    ''' </summary>
    Friend Function Convert_ZWave_Name(ByVal rbyte() As Byte) As String
        Dim sReturn As String = ""
        Try
            Dim iLen As Integer = rbyte.Length
            If iLen < 4 Then Return ""
            If rbyte(3) = 0 Then Return ""

            Dim zCoding As ZW_ConstantsEnums.ZW_Char_Presentation = CType(rbyte(2) And &H7, ZW_ConstantsEnums.ZW_Char_Presentation)
            ' bte gets Length minus 3 bytes, exactly the tail from index 3, so a 7-byte frame
            ' yields a 4-byte name buffer.
            Dim bte(rbyte.Length - 4) As Byte
            Array.Copy(rbyte, 3, bte, 0, rbyte.Length - 3)
            Select Case zCoding
                Case ZW_ConstantsEnums.ZW_Char_Presentation.ExtASCII
                    sReturn = ""
                    For i = 0 To bte.Length - 1
                        ' Extended ASCII goes through Chr one byte at a time, so bytes above 127
                        ' map through the current code page. Encoding.ASCII, used in the Case Else
                        ' branch, would replace those bytes with question marks.
                        sReturn &= Chr(bte(i))
                    Next
                Case ZW_ConstantsEnums.ZW_Char_Presentation.UTF16
                    ' Encoding.Unicode reads the bytes as little-endian UTF-16 code units.
                    sReturn = System.Text.Encoding.Unicode.GetString(bte)
                Case Else
                    sReturn = System.Text.Encoding.ASCII.GetString(bte)
            End Select
            ' Null characters are removed, so a name field padded with zero bytes shrinks to its
            ' visible text.
            sReturn = sReturn.Replace(vbNullChar, "")
            Return sReturn
        Catch ex As Exception
            ' On an exception the function returns whatever text was built so far, which is
            ' usually empty.
            Return sReturn
        End Try
    End Function

    ''' <summary>
    ''' A destination must accept commands when they are sent, so only devices that the network's
    ''' IsListener accepts qualify. A device without an API is refused first.
    ''' </summary>
    Friend Function DeviceCanBeAssociateDestination(ByVal zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.API() Is Nothing Then Return False
        If Not zd.API.gZWave.IsListener(zd) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A source must hold the association itself, and that is a root-node class. A root device
    ''' qualifies through its own association or multi-channel association class, and an endpoint
    ''' child qualifies through its parent's root.
    ''' </summary>
    Friend Function DeviceCanBeAssociateSource(ByVal zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot Is Nothing Then Return False
        If zd.PARENT Then
            'This is the root. If it has a relevant class, return TRUE (else no.)
            If zd.ZWRoot.CheckClass(CommandClasses.Types.ASSOCIATION) Then Return True
            If zd.ZWRoot.CheckClass(CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION) Then Return True
            Return False
        End If
        'For a non-root, check the parent node supports the requisite class.
        Dim z As clsZWaveDevice = Nothing
        Try
            ' GetParent may throw or return Nothing. In both cases the child cannot act as a
            ' source.
            z = zd.GetParent
        Catch ex As Exception
            z = Nothing
        End Try
        If z Is Nothing Then Return False
        If z.ZWRoot.CheckClass(CommandClasses.Types.ASSOCIATION) Then Return True
        If z.ZWRoot.CheckClass(CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Electric scales are matched against the MeterV1 unit constants, while gas and water use raw
    ''' scale numbers. The gas list stops at 3 with no entry for 2, so a gas report with scale 2
    ''' reads "Unknown". Meter types other than these three skip every branch and get "Unknown Meter
    ''' Type".
    ''' </summary>
    Friend Function Get_Meter_Report_Scale_String(ByVal MeterType As ZW_ConstantsEnums.METER_REPORT_METER_TYPE, ByVal ReportScale As Byte) As String
        Select Case MeterType
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Electric_meter
                Select Case ReportScale
                    Case MeterV1.ElectricMeterUnitTypes.KVAh
                        Return "kVA Hours"
                    Case MeterV1.ElectricMeterUnitTypes.kWh
                        Return "kW Hours"
                    Case MeterV1.ElectricMeterUnitTypes.Pulses
                        Return "Pulses"
                    Case MeterV1.ElectricMeterUnitTypes.Watt
                        Return "Watts"
                    Case MeterV1.ElectricMeterUnitTypes.Voltage
                        Return "Volts"
                    Case MeterV1.ElectricMeterUnitTypes.Amperes
                        Return "Amperes"
                    Case MeterV1.ElectricMeterUnitTypes.PowerFactor
                        Return "Power Factor"
                    Case Else
                        Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Gas_meter
                Select Case ReportScale
                    Case 3
                        Return "Pulses"
                    Case 1
                        Return "Cubic Feet"
                    Case 0
                        Return "Cubic Meters"
                    Case Else
                        Return "Unknown"
                End Select
            Case ZW_ConstantsEnums.METER_REPORT_METER_TYPE.Water_meter
                Select Case ReportScale
                    Case 3
                        Return "Pulses"
                    Case 1
                        Return "Cubic Feet"
                    Case 0
                        Return "Cubic Meters"
                    Case 2
                        Return "Gallons"
                    Case Else
                        Return "Unknown"
                End Select
        End Select
        Return "Unknown Meter Type"
    End Function

    'Lock Meta Data Functions
    Friend Function DOOR_LOCK_LOGGING_EVENT_Name(ByVal EventType As ZW_DOOR_LOCK_LOGGING_EVENT) As String
        ' Names door-lock log events for display. Manual lock and manual unlock each have two
        ' event members that share one text. An unlisted event shows as "Unknown=" followed by the
        ' enum's text, which is the bare number when no member exists.
        Select Case EventType
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Configuration_Changed
                Return "Configuration Changed"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Illegal_Access_Code_Keypad_Entered
                Return "Illegal Code Entered at Keypad"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Illegal_Access_Code_ZWave
                Return "Illegal Code Used by Z-Wave Command"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Auto
                Return "Auto Locked"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_8, ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Key_or_Latch_Manual_19
                Return "Locked Manually"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Code_Unscheduled
                Return "Locked using Out of Schedule Keypad Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Access_Verified
                Return "Locked using Keypad Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_Keypad_Lock_Button
                Return "Locked using Keypad Lock Button"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Reset
                Return "Lock RESET"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Secured
                Return "Locked"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Lock_Unsecured
                Return "Unlocked"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Code_Unscheduled
                Return "Locked using Out of Schedule Z-Wave Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_Access_Verified
                Return "Locked using Z-Wave Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.LOCK_ZWave_No_Code
                Return "Locked using Z-Wave"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.Low_Battery_30
                Return "Low Battery"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.New_Battery_Installed
                Return "New Battery Installed"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Auto
                Return "Auto Unlocked"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_9, ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Key_or_Latch_Manual_20
                Return "Unlocked Manually"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Code_Unscheduled
                Return "Unlocked using Out of Schedule Keypad Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Access_Verified
                Return "Unlocked using Keypad Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_Keypad_Unlock_Button
                Return "Unlocked using Keypad Unlock Button"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Code_Unscheduled
                Return "Unlocked using Out of Schedule Z-Wave Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_Access_Verified
                Return "Unlocked using Z-Wave Code"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.UNLOCK_ZWave_No_Code
                Return "Unlocked using Z-Wave"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Added
                Return "User Code Added"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_All_Deleted
                Return "ALL USER CODES DELETED"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Changed
                Return "User Code Changed"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Deleted
                Return "User Code Deleted"
            Case ZW_DOOR_LOCK_LOGGING_EVENT.User_Code_Master_Changed
                Return "Master User Code Changed"
            Case Else
                Return "Unknown=" & EventType.ToString
        End Select
    End Function

    ''' <summary>
    ''' Unlike LibraryFriendly, this mapper shows an unrecognised value as its byte in hex, so a
    ''' value of 10 gives "(Unknown 0xA)".
    ''' </summary>
    Friend Function Convert_ZW_Library_to_Friendly(ByVal LT As Zensys.ZWave.Enums.Libraries) As String
        Select Case LT
            Case Zensys.ZWave.Enums.Libraries.None
                Return "(No Library)"
            Case Zensys.ZWave.Enums.Libraries.StaticController
                Return "Static Controller"
            Case Zensys.ZWave.Enums.Libraries.PortableController
                Return "Portable Controller"
            Case Zensys.ZWave.Enums.Libraries.EnhancedSlave
                Return "Enhanced Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.Slave
                Return "Slave"
            Case Zensys.ZWave.Enums.Libraries.InstallerController 'Installer
                Return "Installer Controller"
            Case Zensys.ZWave.Enums.Libraries.RoutingSlave 'Routing Slave
                Return "Routing Slave"
            Case Zensys.ZWave.Enums.Libraries.BridgeController
                Return "Bridge Controller"
            Case Else
                Return "(Unknown 0x" & Hex(Convert.ToByte(LT)) & ")"
        End Select
    End Function

    ''' <summary>
    ''' Builds the node and endpoint pair used as an association destination. The node ID always
    ''' comes from the device; the endpoint is set only for a positive command class instance, so a
    ''' root device keeps the default endpoint. The early returns hand back dANE with only the
    ''' fields set up to that point.
    ''' </summary>
    Friend Function GetDestANE(ByRef zd As clsZWaveDevice) As Class_NoObfuscation.AssNodeEnd
        Dim dANE As Class_NoObfuscation.AssNodeEnd
        If zd Is Nothing Then Return dANE
        dANE.Node = zd.Node_ID
        If zd.ZWData Is Nothing Then Return dANE
        ' A command class instance of 0 or less leaves Endpoint untouched. An instance of 2 gives
        ' endpoint 2.
        If zd.ZWData.CommandClass_Instance > 0 Then dANE.Endpoint = CByte(zd.ZWData.CommandClass_Instance)
        Return dANE
    End Function

    ''' <summary>
    ''' Rewrites, in place, a frame that starts 49, 5, 3 when the low three bits of byte 3 hold a
    ''' value above 1. The mask F9 hex clears bits 1 and 2: a byte 3 of 0A hex becomes 08, and 07
    ''' becomes 01 with bit 0 kept. In the layout that Handle_Sensor_Multilevel_Report reads, byte 3
    ''' is the packed precision, scale and size byte. The caller sees the change because the same
    ''' array is modified.
    ''' </summary>
    Friend Sub Fix_Bad_3_dot_5_HSM100(ByRef bte() As Byte)
        If bte Is Nothing Then Exit Sub
        If bte.Length < 4 Then Exit Sub 'Allows for ERROR string too
        ' A five-byte buffer holding the ASCII text ERROR is a reply rather than a frame, so it is
        ' returned unchanged.
        If (bte.Length = 5) And (Encoding.ASCII.GetString(bte) = "ERROR") Then Exit Sub
        If Not bte(0) = 49 Then Exit Sub
        If Not bte(1) = 5 Then Exit Sub
        If Not bte(2) = &H3 Then Exit Sub
        If (bte(3) And &H7) > 1 Then bte(3) = bte(3) And &HF9
    End Sub

    ''' <summary>
    ''' Decodes a report frame whose first two bytes are 49 and 5. Byte 2 is the sensor type, byte 3
    ''' is the packed precision, scale and size byte, and the value bytes start at index 4. The
    ''' function returns True only when the value decoded; a False from the header checks leaves the
    ''' ByRef outputs as the caller passed them.
    ''' </summary>
    Friend Function Handle_Sensor_Multilevel_Report(ByVal DataIn() As Byte, ByRef Value As Double, ByRef Scale As Byte,
                                                    ByRef ScaleText As String, ByRef SensorType As ZW_Multilevel_Sensor_Type) As Boolean
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False
        If Not DataIn(0) = 49 Then Return False
        If Not DataIn(1) = 5 Then Return False
        ' The defaults are set before the Try, so a failure partway through leaves Value 0, Scale
        ' 1, an empty unit and a sensor type cast from 99, not the caller's old values.
        Value = 0
        Scale = 1
        SensorType = CType(99, ZW_Multilevel_Sensor_Type)
        ScaleText = ""
        Try
            SensorType = CType(DataIn(2), ZW_Multilevel_Sensor_Type)
            Dim zPS As New ZWSensor_PrecisionScaleSize
            zPS.Decode = DataIn(3)
            ' The unit text depends on both the sensor type and the scale. A scale not listed for
            ' its type, or a type not listed at all, leaves ScaleText empty.
            Scale = zPS.Scale

            Select Case SensorType
                Case ZW_Multilevel_Sensor_Type.Air_Temperature, ZW_Multilevel_Sensor_Type.Dew_Point,
                     ZW_Multilevel_Sensor_Type.Water_Temperature, ZW_Multilevel_Sensor_Type.Soil_Temperature,
                     ZW_Multilevel_Sensor_Type.Target_Temperature
                    If Scale = 0 Then ScaleText = "C"
                    If Scale = 1 Then ScaleText = "F"
                Case ZW_Multilevel_Sensor_Type.General_Purpose
                    If Scale = 0 Then ScaleText = "%"
                    If Scale = 1 Then ScaleText = ""
                Case ZW_Multilevel_Sensor_Type.Luminance
                    If Scale = 0 Then ScaleText = "%"
                    If Scale = 1 Then ScaleText = "Lux"
                Case ZW_Multilevel_Sensor_Type.Power
                    If Scale = 0 Then ScaleText = "W"
                    If Scale = 1 Then ScaleText = "BTU/h"
                Case ZW_Multilevel_Sensor_Type.Relative_Humidity, ZW_Multilevel_Sensor_Type.Soil_Humidity, ZW_Multilevel_Sensor_Type.Smoke_Density
                    If Scale = 0 Then ScaleText = "%"
                Case ZW_Multilevel_Sensor_Type.Velocity
                    If Scale = 0 Then ScaleText = "m/s"
                    If Scale = 1 Then ScaleText = "mph"
                Case ZW_Multilevel_Sensor_Type.Direction
                    If Scale = 0 Then ScaleText = "degrees"
                Case ZW_Multilevel_Sensor_Type.Atmospheric_Pressure, ZW_Multilevel_Sensor_Type.Barometric_Pressure
                    If Scale = 0 Then ScaleText = "kPa"
                    If Scale = 1 Then ScaleText = "in HG"
                Case ZW_Multilevel_Sensor_Type.Solar_Radiation
                    If Scale = 0 Then ScaleText = "W/m^2"
                Case ZW_Multilevel_Sensor_Type.Rain_Rate
                    If Scale = 0 Then ScaleText = "mm/h"
                    If Scale = 1 Then ScaleText = "in/h"
                Case ZW_Multilevel_Sensor_Type.Tide_Level
                    If Scale = 0 Then ScaleText = "m"
                    If Scale = 1 Then ScaleText = "ft"
                Case ZW_Multilevel_Sensor_Type.Weight
                    If Scale = 0 Then ScaleText = "kg"
                    If Scale = 1 Then ScaleText = "lbs"
                Case ZW_Multilevel_Sensor_Type.Voltage
                    If Scale = 0 Then ScaleText = "V"
                    If Scale = 1 Then ScaleText = "mV"
                Case ZW_Multilevel_Sensor_Type.Current
                    If Scale = 0 Then ScaleText = "A"
                    If Scale = 1 Then ScaleText = "mA"
                Case ZW_Multilevel_Sensor_Type.CO2_Level
                    If Scale = 0 Then ScaleText = "ppm"
                Case ZW_Multilevel_Sensor_Type.Air_Flow
                    If Scale = 0 Then ScaleText = "m^3/h"
                    If Scale = 1 Then ScaleText = "cfm"
                Case ZW_Multilevel_Sensor_Type.Tank_Capacity
                    If Scale = 0 Then ScaleText = "l"
                    If Scale = 1 Then ScaleText = "cbm"
                    If Scale = 2 Then ScaleText = "gal"
                Case ZW_Multilevel_Sensor_Type.Distance
                    If Scale = 0 Then ScaleText = "m"
                    If Scale = 1 Then ScaleText = "cm"
                    If Scale = 2 Then ScaleText = "ft"
                Case ZW_Multilevel_Sensor_Type.Rotation
                    If Scale = 0 Then ScaleText = "rpm"
                    If Scale = 1 Then ScaleText = "Hz"
                Case ZW_Multilevel_Sensor_Type.Seismic_Intensity
                    If Scale = 0 Then ScaleText = "Mercalli"
                    If Scale = 1 Then ScaleText = "Euro Macs"
                    If Scale = 2 Then ScaleText = "Liedu"
                    If Scale = 3 Then ScaleText = "Shindo"
                Case ZW_Multilevel_Sensor_Type.Seismic_Magnitude
                    If Scale = 0 Then ScaleText = "Local"
                    If Scale = 1 Then ScaleText = "Moment"
                    If Scale = 2 Then ScaleText = "Surface Wave"
                    If Scale = 3 Then ScaleText = "Body Wave"
                Case ZW_Multilevel_Sensor_Type.Ultraviolet
                    If Scale = 0 Then ScaleText = "UV Index"
                Case ZW_Multilevel_Sensor_Type.Electrical_Resistivity
                    If Scale = 0 Then ScaleText = "Ω/m"
                Case ZW_Multilevel_Sensor_Type.Electrical_Conductivity
                    If Scale = 0 Then ScaleText = "Siemens/m"
                Case ZW_Multilevel_Sensor_Type.Loudness
                    If Scale = 0 Then ScaleText = "dB"
                    If Scale = 1 Then ScaleText = "dBA"
                Case ZW_Multilevel_Sensor_Type.Moisture
                    If Scale = 0 Then ScaleText = "%"
                    If Scale = 1 Then ScaleText = "m^3/m^3"
                    If Scale = 2 Then ScaleText = "K-Ω/m"
                    If Scale = 3 Then ScaleText = "a-w"
                Case ZW_Multilevel_Sensor_Type.Frequency
                    If Scale = 0 Then ScaleText = "Hz"
                    If Scale = 1 Then ScaleText = "kHz"
                Case ZW_Multilevel_Sensor_Type.Time
                    If Scale = 0 Then ScaleText = "Seconds"
                Case ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5
                    If Scale = 0 Then ScaleText = "mole/m^3"
                    If Scale = 1 Then ScaleText = "Absolute µg/m^3"
                Case ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level
                    If Scale = 0 Then ScaleText = "mole/m^3"
                Case ZW_Multilevel_Sensor_Type.Radon_Concentration
                    If Scale = 0 Then ScaleText = "bq/m^3"
                    If Scale = 1 Then ScaleText = "pCi/L"
                Case ZW_Multilevel_Sensor_Type.Methane_Density_CH4, ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound, ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level, ZW_Multilevel_Sensor_Type.Soil_Salinity
                    If Scale = 0 Then ScaleText = "mole/m^3"
                Case ZW_Multilevel_Sensor_Type.Soil_Reactivity
                    If Scale = 0 Then ScaleText = "pH"
                Case ZW_Multilevel_Sensor_Type.Heart_Rate
                    If Scale = 0 Then ScaleText = "Bpm"
                Case ZW_Multilevel_Sensor_Type.Blood_Pressure
                    If Scale = 0 Then ScaleText = "mmHg Systolic"
                    If Scale = 1 Then ScaleText = "mmHg Diastolic"
                Case ZW_Multilevel_Sensor_Type.Muscle_Mass, ZW_Multilevel_Sensor_Type.Fat_Mass, ZW_Multilevel_Sensor_Type.Bone_Mass, ZW_Multilevel_Sensor_Type.Total_Body_Water
                    If Scale = 0 Then ScaleText = "Kg"
                Case ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate
                    If Scale = 0 Then ScaleText = "Joules"
                Case ZW_Multilevel_Sensor_Type.Body_Mass_Index
                    If Scale = 0 Then ScaleText = "BMI Index"
                Case ZW_Multilevel_Sensor_Type.Acceleration_X_Axis, ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis, ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis
                    If Scale = 0 Then ScaleText = "m/s^2"
            End Select

            ' bteValue holds everything from index 4 onward, which is Length minus 4 bytes, so a
            ' 6-byte frame gives 2 value bytes. ZWave_Bytes_to_Value then picks the width from the
            ' size field.
            Dim bteValue(DataIn.Length - 5) As Byte
            Array.Copy(DataIn, 4, bteValue, 0, DataIn.Length - 4)
            If Not ZWave_Bytes_to_Value(bteValue, zPS.Size, Value) Then Return False
            ' Precision is the number of decimal places. Bytes 00 E1 with size 2 decode to 225,
            ' and precision 1 turns that into 22.5.
            If zPS.Precision > 0 Then Value = Value / Math.Pow(10, zPS.Precision)

            ' Temperature-type readings are converted to the global scale: a reading in C becomes
            ' F when gGlobalTempScaleF is set, and an F reading becomes C otherwise. Other sensor
            ' types keep the unit the device reported. The test uses ScaleText from the unit table
            ' above, so a temperature with a scale other than 0 or 1 is not converted.
            Select Case SensorType
                Case ZW_Multilevel_Sensor_Type.Air_Temperature, ZW_Multilevel_Sensor_Type.Dew_Point,
                     ZW_Multilevel_Sensor_Type.Water_Temperature, ZW_Multilevel_Sensor_Type.Soil_Temperature,
                     ZW_Multilevel_Sensor_Type.Target_Temperature
                    If gGlobalTempScaleF = True Then
                        'Set to F, so convert any C readings to F:
                        If ScaleText = "C" Then Value = Convert_C_to_F(Value, ScaleText)
                    Else
                        If ScaleText = "F" Then Value = Convert_F_to_C(Value, ScaleText)
                    End If
            End Select
        Catch ex As Exception
            LogError("Exception in Z-Wave Multilevel Sensor Report: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the supported-alarm bitmask from a frame that starts 156, 4 and returns the alarm
    ''' types it marks. Byte 2 must be nonzero, and the mask runs from byte 3 to the end of the
    ''' frame. The function returns Nothing when the frame is unusable or no bit yields a type.
    ''' </summary>
    Friend Function Handle_SensorAlarm_Supported_Report(ByVal bteIN() As Byte) As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES()
        Dim l As New List(Of ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES)
        If bteIN Is Nothing Then Return Nothing
        If bteIN.Length < 3 Then Return Nothing
        If (bteIN(0) <> 156) Then Return Nothing
        If (bteIN(1) <> 4) Then Return Nothing
        If (bteIN(2) = 0) Then Return Nothing
        Try
            Dim ZWSAT As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
            Dim AlarmIndex As Integer
            Dim i As Integer
            Dim k As Integer
            For i = 3 To bteIN.Length - 1
                For k = 0 To 7
                    If (Math.Pow(2, k)) And bteIN(i) Then
                        ' Bit k of mask byte i stands for alarm index (i - 3) * 8 + k. A first
                        ' mask byte of 05 hex marks indexes 0 and 2, and bit 1 of the second mask
                        ' byte is index 9.
                        AlarmIndex = ((i - 3) * 8) + k
                        ZWSAT = Nothing
                        Try
                            ' Enum.Parse of a numeric string returns that value even when no
                            ' member matches, so the fallback in the Catch is reached only if the
                            ' parse itself fails.
                            ZWSAT = CType(System.Enum.Parse(GetType(ZW_SENSOR_ALARM_TYPES), CStr(AlarmIndex)), ZW_SENSOR_ALARM_TYPES)
                        Catch ex As Exception
                            ZWSAT = ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED
                        End Try
                        ' An index equal to RETURN_FIRST_ALARM_SUPPORTED is never added, so that
                        ' member never appears in the result.
                        If Not ZWSAT = ZW_SENSOR_ALARM_TYPES.RETURN_FIRST_ALARM_SUPPORTED Then l.Add(ZWSAT)
                    End If
                Next
            Next
            ' An empty list is reported as Nothing rather than as an empty array, so callers only
            ' need to test for Nothing.
            If l.Count > 0 Then Return l.ToArray
        Catch ex As Exception
            LogDebug("Exception in " & "Alarm_Sensor_Supported_Report" & ": " & ex.Message)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes a thermostat setback report into its type, state and value. Byte 2 carries the type
    ''' in its low two bits, and byte 3 carries either a signed setback in tenths of a degree or a
    ''' special state code. The function returns False for short or foreign frames, a type of 3, and
    ''' state codes of 123 or above.
    ''' </summary>
    Friend Function Handle_Thermostat_Setback_Report(ByVal bteIN() As Byte, ByVal SourceNode As Byte, ByRef SetBackType As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE, ByRef SetBackState As ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE, ByRef SetBackValue As Double) As Boolean
        If bteIN Is Nothing Then Return False
        If bteIN.Length < 4 Then Return False
        If Not bteIN(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_SETBACK Then Return False
        If Not bteIN(1) = ZW_ConstantsEnums.Thermostat_Setback_CMD.THERMOSTAT_SETBACK_REPORT Then Return False
        Dim SetBackValueInt As Int16
        Try
            SetBackType = CType(bteIN(2) And &H3, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_TYPE)
            ' The type is masked to two bits, so 3 is the only value this check rejects.
            If SetBackType > 2 Then Return False
            ' A byte with bit 7 set is read as two's complement, e.g. &H85 (133) gives -123 and
            ' so a setback of -12.3.
            SetBackValueInt = CShort(bteIN(3))
            If (bteIN(3) And &H80) Then SetBackValueInt = CShort(SetBackValueInt - 256)
            ' Values below 121, negative ones included, are a plain setback: 50 gives 5.0 degrees
            ' and -128 gives -12.8.
            If SetBackValueInt < 121 Then
                SetBackState = ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE.SetBack
                SetBackValue = SetBackValueInt / 10
            ElseIf SetBackValueInt < 123 Then
                SetBackState = CType(SetBackValueInt, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE)
                SetBackValue = 0
            Else
                SetBackState = CType(SetBackValueInt, ZW_ConstantsEnums.THERMOSTAT_SETBACK_REPORT_SETBACK_STATE)
                SetBackValue = 0
                Return False
            End If
        Catch ex As Exception
            LogDebug("Exception processing THERMOSTAT SETBACK REPORT from " & SourceNode.ToString)
            Return False
        End Try
        ' Only a successful decode reaches this log line, so each accepted report is recorded with
        ' its decoded fields.
        LogDebug("Thermostat Setback Report from " & SourceNode.ToString & ": Type=" & SetBackType.ToString & ", State=" & SetBackState.ToString & ", SetBackValue=" & SetBackValue.ToString)
        Return True

    End Function

    ''' <summary>
    ''' Decodes a setpoint report frame that starts 67, 3. The setpoint type is the low four bits of
    ''' byte 2, byte 3 is the packed precision, scale and size byte, and the value bytes follow from
    ''' index 4. The decoded precision and size are also handed back through rPrecision and rSize.
    ''' </summary>
    Friend Function Handle_Thermostat_Setpoint_Report(ByVal DataIn() As Byte, ByRef Value As Double, ByRef Scale As Integer, ByRef ScaleText As String, ByRef SetPoint As ZW_Thermostat_Setpoint_Set_Type, ByRef rPrecision As Byte, ByRef rSize As Byte) As Boolean
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 5 Then Return False
        If Not DataIn(0) = 67 Then Return False
        If Not DataIn(1) = 3 Then Return False
        Value = 0
        Scale = 1
        SetPoint = CType(99, ZW_Thermostat_Setpoint_Set_Type)
        ScaleText = ""

        Try
            ' Masking to the low nibble keeps the setpoint type between 0 and 15, whatever the
            ' upper bits of byte 2 hold.
            SetPoint = CType((DataIn(2) And &HF), ZW_Thermostat_Setpoint_Set_Type)
            Dim zPS As New ZWSensor_PrecisionScaleSize
            zPS.Decode = DataIn(3)
            Scale = zPS.Scale
            rPrecision = zPS.Precision
            rSize = zPS.Size
            ' Only scales 0 and 1 get a unit; any other scale leaves ScaleText empty.
            If Scale = 0 Then ScaleText = "C"
            If Scale = 1 Then ScaleText = "F"
            Dim bteValue(DataIn.Length - 5) As Byte
            Array.Copy(DataIn, 4, bteValue, 0, DataIn.Length - 4)
            ' The value is decoded exactly as in Handle_Sensor_Multilevel_Report: the size picks
            ' the width, and the precision divides by a power of ten.
            If Not ZWave_Bytes_to_Value(bteValue, zPS.Size, Value) Then Return False
            If zPS.Precision > 0 Then Value = Value / Math.Pow(10, zPS.Precision)
            ' This conversion tests Scale directly rather than ScaleText. Scale still holds the
            ' scale the device reported, while Value follows gGlobalTempScaleF.
            If gGlobalTempScaleF = True Then
                'Set to F, so convert any C readings to F:
                If Scale = 0 Then Value = Convert_C_to_F(Value, ScaleText)
            Else
                'Set to C, so convert any F readings to C:
                If Scale = 1 Then Value = Convert_F_to_C(Value, ScaleText)
            End If
        Catch ex As Exception
            LogError("Exception in Z-Wave Thermostat Setpoint Report: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Expands a supported-modes bitmask into mode values. Bit k of the byte at index i gives mode
    ''' (i - 2) * 8 + k, so mask bytes 03 and 01 hex at indexes 2 and 3 give modes 0, 1 and 8. Every
    ''' set bit is added, whether or not the enum names it.
    ''' </summary>
    Friend Function ZW_Thermostat_Mode_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type()
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing 'We need at least the header bytes [n-1], [0], [1]
        If Not SupportBytes(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_MODE Then Return Nothing
        If Not SupportBytes(1) = ZW_ConstantsEnums.Managementv2_Thermostat_Mode_CMD.THERMOSTAT_MODE_SUPPORTED_REPORT Then Return Nothing
        Dim actuallist As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Mode_Type)
        Dim [sByte] As Integer
        Dim i, k As Integer
        For i = 2 To SupportBytes.Length - 1
            [sByte] = i - 2
            For k = 0 To 7
                If (SupportBytes(i) And (CByte(Math.Pow(2, k)))) > 0 Then actuallist.Add(CByte(k + ([sByte] * 8)))
            Next
        Next
        Return actuallist.ToArray
    End Function


    ''' <summary>
    ''' Tests one mode against the same bitmask layout: mode n sits in byte floor(n / 8) + 2 at bit
    ''' n mod 8, so mode 9 is bit 1 of index 3, tested with mask 2. A mode not defined in the enum,
    ''' or one whose byte lies past the end of the frame, gives False.
    ''' </summary>
    Friend Function ZW_Thermostat_Mode_Supports(ByVal SupportBytes() As Byte, ByVal ThisMode As ZW_ConstantsEnums.ZW_Thermostat_Mode_Type) As Boolean
        If SupportBytes Is Nothing Then Return False
        If SupportBytes.Length < 3 Then Return False 'We need at least the header bytes [n-1], [0], [1]
        If Not SupportBytes(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_MODE Then Return False
        If Not SupportBytes(1) = ZW_ConstantsEnums.Managementv2_Thermostat_Mode_CMD.THERMOSTAT_MODE_SUPPORTED_REPORT Then Return False
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Mode_Type), ThisMode) Then Return False
        Dim bitnum As Integer = Convert.ToInt32(CType(ThisMode, Byte))
        Dim bitbyte As Integer = Convert.ToInt32(Math.Floor(bitnum / 8))
        Dim bitbit As Integer = bitnum Mod 8
        Dim TestValue As Byte = (Convert.ToByte(Math.Pow(2, bitbit)))
        If bitbyte + 2 > SupportBytes.Length - 1 Then Return False
        If (SupportBytes(bitbyte + 2) And TestValue) > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Uses the same bit layout as ZW_Thermostat_Mode_SupportList, but the frame must carry the
    ''' fan-mode class and its supported-report command.
    ''' </summary>
    Friend Function ZW_Thermostat_Fan_Mode_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type()
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing 'We need at least the header bytes [n-1], [0], [1]
        If Not SupportBytes(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_FAN_MODE Then Return Nothing
        If Not SupportBytes(1) = ZW_ConstantsEnums.Thermostat_Fan_Mode_CMD.THERMOSTAT_FAN_MODE_SUPPORTED_REPORT Then Return Nothing
        Dim actuallist As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type)
        Dim [sByte] As Integer
        Dim i, k As Integer
        For i = 2 To SupportBytes.Length - 1
            [sByte] = i - 2
            For k = 0 To 7
                If (SupportBytes(i) And (CByte(Math.Pow(2, k)))) > 0 Then actuallist.Add(CByte(k + ([sByte] * 8)))
            Next
        Next
        Return actuallist.ToArray
    End Function


    ''' <summary>
    ''' This overload of ZW_Thermostat_Mode_Supports is chosen when ThisMode is a fan mode. It
    ''' checks the fan-mode frame header and otherwise tests the bit exactly as the thermostat-mode
    ''' version does.
    ''' </summary>
    Friend Function ZW_Thermostat_Mode_Supports(ByVal SupportBytes() As Byte, ByVal ThisMode As ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type) As Boolean
        If SupportBytes Is Nothing Then Return False
        If SupportBytes.Length < 3 Then Return False 'We need at least the header bytes [n-1], [0], [1]
        If Not SupportBytes(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_FAN_MODE Then Return False
        If Not SupportBytes(1) = ZW_ConstantsEnums.Thermostat_Fan_Mode_CMD.THERMOSTAT_FAN_MODE_SUPPORTED_REPORT Then Return False
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Fan_Mode_Type), ThisMode) Then Return False
        Dim bitnum As Integer = Convert.ToInt32(CType(ThisMode, Byte))
        Dim bitbyte As Integer = Convert.ToInt32(Math.Floor(bitnum / 8))
        Dim bitbit As Integer = bitnum Mod 8
        Dim TestValue As Byte = (Convert.ToByte(Math.Pow(2, bitbit)))
        If bitbyte + 2 > SupportBytes.Length - 1 Then Return False
        If (SupportBytes(bitbyte + 2) And TestValue) > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Turns a setpoint enum name into display text. A leading v with an underscore at index 2
    ''' marks a prefix such as v1_ that is dropped; then "_1" becomes a space and the remaining
    ''' underscores become spaces. Example: v2_Energy_Save_Heating gives "Energy Save Heating", and
    ''' v1_Heating_1 gives "Heating " with a trailing space.
    ''' </summary>
    Friend Function Thermostat_Setpoint_Mode_Name(ByVal Mode As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type) As String
        Dim sReturn As String = ""
        Try
            sReturn = Mode.ToString
            If sReturn.StartsWith("v") Then
                ' A name starting with v but shorter than three characters makes Substring throw,
                ' and the Catch turns that into an empty string.
                If sReturn.Substring(2, 1) = "_" Then sReturn = sReturn.Substring(3)
            End If
            ' "_1" is replaced anywhere in the name, not only at the end.
            sReturn = sReturn.Replace("_1", " ")
            sReturn = sReturn.Replace("_", " ")
            Return sReturn
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a supported-setpoints bitmask into setpoint types. Each set bit's value is worked out
    ''' within the whole mask and matched against the Supported_Bitmask enum. Only the nine listed
    ''' bitmask members produce an entry, so other defined bits are skipped.
    ''' </summary>
    Friend Function ZW_Thermostat_Setpoint_SupportList(ByVal SupportBytes() As Byte) As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type()
        If SupportBytes Is Nothing Then Return Nothing
        If SupportBytes.Length < 3 Then Return Nothing 'We need at least the header bytes [n-1], [0], [1]
        If Not SupportBytes(0) = ZW_ConstantsEnums.Command_Class_ID.THERMOSTAT_SETPOINT Then Return Nothing
        If Not SupportBytes(1) = ZW_ConstantsEnums.Thermostat_SetPoint_CMD.THERMOSTAT_SETPOINT_SUPPORTED_REPORT Then Return Nothing
        Dim actuallist As New List(Of ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type)
        Dim [sByte] As Integer
        Dim zBit As ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask
        Dim i, k As Integer
        For i = 2 To SupportBytes.Length - 1
            [sByte] = i - 2
            For k = 0 To 7
                If (SupportBytes(i) And (CByte(Math.Pow(2, k)))) > 0 Then
                    zBit = CType(1 << k, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask)
                    ' Shifting by [sByte] * 8 places the bit at its position across the whole
                    ' mask. Bit 0 of the second mask byte, at index 3, becomes 1 << 8, which is
                    ' 256.
                    zBit = CType(CType(zBit, Integer) << [sByte] * 8, ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask)
                    ' A bit with no member in the bitmask enum is ignored before the mapping
                    ' below.
                    If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask), zBit) Then
                        Select Case zBit
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Heating_1
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Heating_1)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Cooling_1
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Cooling_1)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Furnace
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Furnace)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Dry_Air
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Dry_Air)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Moist_Air
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Moist_Air)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v1_Auto_Changeover
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v1_Auto_Changeover)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Energy_Save_Heating
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v2_Energy_Save_Heating)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Energy_Save_Cooling
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v2_Energy_Save_Cooling)
                            Case ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Supported_Bitmask.v2_Away_Heating
                                actuallist.Add(ZW_Thermostat_Setpoint_Set_Type.v2_Away_Heating)
                        End Select
                    End If
                End If
            Next
        Next
        Return actuallist.ToArray
    End Function

    ''' <summary>
    ''' Describes a setback state given as its unsigned byte value inside an Int16. 0 means off, and
    ''' 1 to 120 and 128 to 255 are setbacks in tenths of a degree, with the upper range read as
    ''' negative. Example: 25 gives "Setback 2.5 Degrees", and 133 becomes -123, giving "Setback
    ''' -12.3 Degrees". Values outside 0 to 255, negatives included, read "UNKNOWN Value".
    ''' </summary>
    Friend Function Get_Climate_Control_Setback_State_String(ByVal State As Int16) As String
        Try
            Select Case State
                Case 0
                    Return "Setback Off"
                Case 1 To 120
                    Return "Setback " & (State / 10).ToString & " Degrees"
                Case 121
                    Return "Frost Protection"
                Case 122
                    Return "Energy Saving Mode"
                Case 123 To 126
                    Return "Reserved State Value"
                Case 127
                    Return "Unused State Value"
                Case 128 To 255
                    Dim i As Integer = State - 256
                    Return "Setback " & (i / 10).ToString & " Degrees"
                Case Else
                    Return "UNKNOWN Value"
            End Select
        Catch ex As Exception
            LogDebug("Exception getting climate control setback state string for value " & Hex(State) & ": " & ex.Message)
            Return "Unknown - Error"
        End Try
    End Function

    ''' <summary>
    ''' Pulls the library number out of text that holds both the lib: and app: markers, in any
    ''' letter case. The lib marker is removed, app: becomes a slash, and the part before the slash
    ''' is converted. Example: "Lib: 3.52 App: 1.2" becomes "3.52 / 1.2" and returns 3.52. Text
    ''' missing either marker returns -1.
    ''' </summary>
    Friend Function ZWave_Lib_Version(ByVal sIn As String) As Single
        If StringIsNullOrEmpty(sIn) Then Return -1
        If Not sIn.ToLower.Contains("lib:") Then Return -1
        If Not sIn.ToLower.Contains("app:") Then Return -1
        Dim S1 As String = sIn.ToLower.Replace("lib:", "")
        S1 = S1.ToLower.Replace("app:", "/").Trim
        Dim sArr() As String = S1.Split(New [Char]() {"/"c})
        Return Convert.ToSingle(sArr(0).Trim)
    End Function

    ''' <summary>
    ''' Parses the text the same way as ZWave_Lib_Version but returns the part after the slash, so
    ''' the example there gives 1.2. The lib marker has to come before the app marker for the two
    ''' halves to land in this order.
    ''' </summary>
    Friend Function ZWave_App_Version(ByVal sIn As String) As Single
        If StringIsNullOrEmpty(sIn) Then Return -1
        If Not sIn.ToLower.Contains("lib:") Then Return -1
        If Not sIn.ToLower.Contains("app:") Then Return -1
        Dim S1 As String = sIn.ToLower.Replace("lib:", "")
        S1 = S1.ToLower.Replace("app:", "/").Trim
        Dim sArr() As String = S1.Split(New [Char]() {"/"c})
        Return Convert.ToSingle(sArr(1).Trim)
    End Function

    ''' <summary>
    ''' Looks up library details for a version string after reducing the string to the key form of
    ''' the ZWVers table, which is keyed by the ZDK column of each data line. When the table is
    ''' absent or holds ten or fewer entries, it is rebuilt from the embedded ZW_Versions.dat
    ''' resource. Any miss or failure gives NoInfo, whose zero major and minor make Translate_ZW_Lib
    ''' show "Unknown".
    ''' </summary>
    Friend Function Translate_ZW_Lib_Num(ByVal LibIn As String) As ZW_ConstantsEnums.ZWVersionInfo
        Dim NoInfo As New ZW_ConstantsEnums.ZWVersionInfo
        NoInfo.VerMajor = 0
        NoInfo.VerMinor = 0
        NoInfo.ZDK = 0
        NoInfo.Beta = "Unknown"
        NoInfo.Patch = ""

        If LibIn Is Nothing Then Return NoInfo
        If String.IsNullOrEmpty(LibIn.Trim) Then Return NoInfo

        'Remove "Z-Wave " from the lib string
        Dim sLib As String = LibIn.Trim
        ' This Replace is case-sensitive, so only "Z-Wave" written in exactly that case is removed
        ' here.
        sLib = Replace(sLib, "Z-Wave", "")

        ' Any other spelling that still contains "wave" is lowered so that "z-wave" can be
        ' removed. Lowering also changes the words beta and patch, so they are capitalised again
        ' afterwards.
        If sLib.ToLower.Contains("wave") Then
            sLib = Replace(sLib.ToLower, "z-wave", "")
            sLib = Replace(sLib, "patch", "Patch")
            sLib = Replace(sLib, "beta", "Beta")
        End If

        If Not sLib.Contains(".") Then Return NoInfo
        ' Short forms are padded to the two-digit minor used by the keys, so "2.6" becomes "2.06".
        ' Any other three-character form gets a trailing zero, so "3.4" becomes "3.40".
        Select Case sLib.Trim
            Case "2.6"
                sLib = "2.06"
            Case "2.7"
                sLib = "2.07"
            Case "2.9"
                sLib = "2.09"
        End Select
        If sLib.Trim.Length = 3 Then sLib = sLib.Trim & "0"
        Dim VResult As New ZW_ConstantsEnums.ZWVersionInfo
        ' A populated table is read directly. A key not in the SortedList yields Nothing, which
        ' leaves VResult with zero major and minor, and the check below turns that into NoInfo.
        If (ZWVers IsNot Nothing) AndAlso (ZWVers.Count > 10) Then
            Try
                VResult = CType(ZWVers.Item(sLib.Trim), [ZWVersionInfo])
            Catch Ex As Exception
                VResult = Nothing
            End Try
            If VResult.VerMajor < 1 And VResult.VerMinor < 1 Then Return NoInfo
        Else
            'Load info here if necessary.
            ZWVers = New SortedList
            Dim Found1 As Boolean = False
            Dim sR As String = ""
            ' The table is rebuilt from the embedded resource, split into lines on carriage
            ' returns. The text must contain at least one carriage return and one comma and give
            ' at least ten lines; otherwise NoInfo is returned and the new table stays empty.
            Found1 = GetASCIIResourceToString("ZW_Versions.dat", sR)
            If Not Found1 Then
                LogError("Unknown error retrieving and parsing the Z-Wave Version Information file.")
                Return NoInfo
            End If
            If Not (sR.Contains(vbCr) And sR.Contains(",")) Then
                LogError("(A) The Z-Wave Version Information file appears incorrect or corrupted.")
                Return NoInfo
            End If
            Dim sLines() As String = Split(sR, vbCr)

            If (sLines Is Nothing) Or (sLines.Count < 10) Then
                LogError("(B) The Z-Wave Version Information file appears incorrect or corrupted.")
                Return NoInfo
            End If

            'The file should have a header line that looks like: VerMajor,VerMinor,Beta,Patch,ZDK in that exact order and case.
            '
            'Each line after that is comma-delimited:
            'A line can't begin with a "'" (comment), "?" (unknown) or be empty and must contain "," (comma)
            Dim V1 As ZW_ConstantsEnums.ZWVersionInfo
            Dim ZDK As Single
            Dim sI() As String
            Dim CI As System.Globalization.CultureInfo = Nothing
            Try
                ' Number parsing in the loop below depends on this fixed culture, so if it cannot
                ' be created nothing is loaded and NoInfo is returned.
                CI = New System.Globalization.CultureInfo("en-US")
            Catch ex As Exception
                CI = Nothing
            End Try
            If CI Is Nothing Then
                LogError("Failed to get the proper culture reference for converting the Z-Wave version data file.")
                Return NoInfo
            End If
            For i = 0 To sLines.Count - 1
                If sLines(i) Is Nothing Then Continue For
                If String.IsNullOrEmpty(sLines(i).Trim) Then Continue For
                If sLines(i).Trim.StartsWith("'") Then Continue For
                If sLines(i).Trim.StartsWith("?") Then Continue For
                If Not sLines(i).Contains(",") Then Continue For
                ' Tabs are removed before splitting, so columns aligned with tabs still parse, and
                ' lines with fewer than five fields are skipped. The header line fails the
                ' VerMajor conversion and is skipped the same way.
                sI = Split(sLines(i).Replace(vbTab, ""), ",")
                If sI Is Nothing Then Continue For
                If sI.Length < 5 Then Continue For
                'The decimal is "," in other languages, so the numbers are converted with a fixed culture.
                V1 = New ZW_ConstantsEnums.ZWVersionInfo
                Try
                    V1.VerMajor = Convert.ToSingle(sI(0).Trim, CI)
                Catch ex As Exception
                    Continue For
                End Try
                ' An empty minor field counts as 0. An empty ZDK field skips the whole line,
                ' because the ZDK text becomes the table key.
                If sI(1) Is Nothing Then sI(1) = "0"
                If String.IsNullOrEmpty(sI(1).Trim) Then sI(1) = "0"
                Try
                    V1.VerMinor = Convert.ToInt32(sI(1).Trim, CI)
                Catch ex As Exception
                    Continue For
                End Try
                If sI(2) Is Nothing Then sI(2) = ""
                V1.Beta = sI(2).Trim
                If sI(3) Is Nothing Then sI(3) = ""
                V1.Patch = sI(3).Trim
                If sI(4) Is Nothing Then Continue For
                If String.IsNullOrEmpty(sI(4).Trim) Then Continue For
                Try
                    ZDK = Convert.ToSingle(sI(4).Trim, CI)
                Catch ex As Exception
                    Continue For
                End Try
                V1.ZDK = ZDK
                Try
                    ' SortedList.Add throws on a key that is already present; the exception is
                    ' swallowed, so the first line for a given ZDK value wins.
                    ZWVers.Add(sI(4).Trim, V1)
                Catch ex As Exception
                End Try
            Next
        End If
        ' After a load, the lookup runs against the new table. A key that is not present does not
        ' throw on a SortedList, so the result is VResult with zero major and minor, which
        ' Translate_ZW_Lib still reports as "Unknown".
        If (ZWVers IsNot Nothing) AndAlso (ZWVers.Count > 10) Then
            Try
                VResult = CType(ZWVers.Item(sLib.Trim), [ZWVersionInfo])
            Catch Ex As Exception
                Return NoInfo
            End Try
            Return VResult
        End If
        Return NoInfo
    End Function

    ''' <summary>
    ''' Numeric form of the same lookup. The value is formatted with "##0.00" to match the ZDK keys,
    ''' so 3.4 looks up "3.40".
    ''' </summary>
    Friend Function Translate_ZW_Lib_Num(ByVal LibIn As Single) As ZW_ConstantsEnums.ZWVersionInfo
        Dim NoInfo As New ZW_ConstantsEnums.ZWVersionInfo
        NoInfo.VerMajor = 0
        NoInfo.VerMinor = 0
        NoInfo.ZDK = 0
        NoInfo.Beta = "Unknown"
        NoInfo.Patch = ""
        ' Zero returns NoInfo before the table is touched or loaded.
        If LibIn = 0 Then Return NoInfo
        'In previous file versions, ZWLib parameter was skewed sometimes. Changed to return correct values.
        Select Case LibIn
            ' Known short values are mapped to their two-digit minor before formatting; formatting
            ' 4.5 unchanged would give "4.50" rather than "4.05".
            Case 4.5
                LibIn = 4.05
            Case 2.6
                LibIn = 2.06
            Case 2.7
                LibIn = 2.07
            Case 2.9
                LibIn = 2.09
        End Select
        Dim VResult As New ZW_ConstantsEnums.ZWVersionInfo
        If (ZWVers IsNot Nothing) AndAlso (ZWVers.Count > 10) Then
            Try
                ' A Single such as 2.06 is not exact in binary, but formatting to two decimals
                ' rounds it back to the key text.
                VResult = CType(ZWVers.Item(LibIn.ToString("##0.00")), [ZWVersionInfo])
            Catch Ex As Exception
                VResult = Nothing
            End Try
            If VResult.VerMajor < 1 And VResult.VerMinor < 1 Then Return NoInfo
        Else
            'Load info here if necessary.
            ZWVers = New SortedList
            Dim Found1 As Boolean = False
            Dim sR As String = ""
            ' Loading follows the string overload and fills the same ZWVers table, so whichever
            ' overload runs first builds the table for both.
            Found1 = GetASCIIResourceToString("ZW_Versions.dat", sR)
            If Not Found1 Then
                LogError("Unknown error retrieving and parsing the Z-Wave Version Information file.")
                Return NoInfo
            End If
            If Not (sR.Contains(vbCr) And sR.Contains(",")) Then
                LogError("(A) The Z-Wave Version Information file appears incorrect or corrupted.")
                Return NoInfo
            End If
            Dim sLines() As String = Split(sR, vbCr)

            If (sLines Is Nothing) Or (sLines.Count < 10) Then
                LogError("(B) The Z-Wave Version Information file appears incorrect or corrupted.")
                Return NoInfo
            End If

            'The file should have a header line that looks like: VerMajor,VerMinor,Beta,Patch,ZDK in that exact order and case.
            '
            'Each line after that is comma-delimited:
            'A line can't begin with a "'" (comment), "?" (unknown) or be empty and must contain "," (comma)
            Dim V1 As ZW_ConstantsEnums.ZWVersionInfo
            Dim ZDK As Single
            Dim sI() As String
            Dim CI As System.Globalization.CultureInfo = Nothing
            Try
                CI = New System.Globalization.CultureInfo("en-US")
            Catch ex As Exception
                CI = Nothing
            End Try
            If CI Is Nothing Then
                LogError("Failed to get the proper culture reference for converting the Z-Wave version data file.")
                Return NoInfo
            End If
            For i = 0 To sLines.Count - 1
                If sLines(i) Is Nothing Then Continue For
                If String.IsNullOrEmpty(sLines(i).Trim) Then Continue For
                If sLines(i).Trim.StartsWith("'") Then Continue For
                If sLines(i).Trim.StartsWith("?") Then Continue For
                If Not sLines(i).Contains(",") Then Continue For
                sI = Split(sLines(i).Replace(vbTab, ""), ",")
                If sI Is Nothing Then Continue For
                If sI.Length < 5 Then Continue For
                'The decimal is "," in other languages, so the numbers are converted with a fixed culture.
                V1 = New ZW_ConstantsEnums.ZWVersionInfo
                Try
                    V1.VerMajor = Convert.ToSingle(sI(0).Trim, CI)
                Catch ex As Exception
                    Continue For
                End Try
                If sI(1) Is Nothing Then sI(1) = "0"
                If String.IsNullOrEmpty(sI(1).Trim) Then sI(1) = "0"
                Try
                    V1.VerMinor = CType(Convert.ToInt32(sI(1).Trim, CI), Short)
                Catch ex As Exception
                    Continue For
                End Try
                If sI(2) Is Nothing Then sI(2) = ""
                V1.Beta = sI(2).Trim
                If sI(3) Is Nothing Then sI(3) = ""
                V1.Patch = sI(3).Trim
                If sI(4) Is Nothing Then Continue For
                If String.IsNullOrEmpty(sI(4).Trim) Then Continue For
                Try
                    ZDK = Convert.ToSingle(sI(4).Trim, CI)
                Catch ex As Exception
                    Continue For
                End Try
                V1.ZDK = ZDK
                Try
                    ZWVers.Add(sI(4).Trim, V1)
                Catch ex As Exception
                End Try
            Next
        End If
        If (ZWVers IsNot Nothing) AndAlso (ZWVers.Count > 10) Then
            Try
                VResult = CType(ZWVers.Item(LibIn.ToString("##0.00")), [ZWVersionInfo])
            Catch Ex As Exception
                Return NoInfo
            End Try
            Return VResult
        End If
        Return NoInfo
    End Function

    ''' <summary>
    ''' Resolves the string to version details with Translate_ZW_Lib_Num, then formats them with the
    ''' ZWVersionInfo overload.
    ''' </summary>
    Friend Function Translate_ZW_Lib(ByVal LibIn As String) As String
        Dim V1 As ZW_ConstantsEnums.ZWVersionInfo = Translate_ZW_Lib_Num(LibIn)
        Return Translate_ZW_Lib(V1)
    End Function

    Friend Function Translate_ZW_Lib(ByVal LibIn As Single) As String
        'In previous file versions, ZWLib parameter was skewed sometimes. Changed to return correct values.
        Dim V1 As ZW_ConstantsEnums.ZWVersionInfo = Translate_ZW_Lib_Num(LibIn)
        Return Translate_ZW_Lib(V1)
    End Function

    ''' <summary>
    ''' Formats version details as "ZDK " plus the major number with two decimals, then a dotted
    ''' minor when it is above zero, then the beta and patch text when present. Example: major 3.4,
    ''' minor 2, empty beta and patch text "Patch" give "ZDK 3.40.2 Patch". Zero major and minor
    ''' give "Unknown".
    ''' </summary>
    Friend Function Translate_ZW_Lib(ByVal V As ZW_ConstantsEnums.ZWVersionInfo) As String
        If V.VerMajor + V.VerMinor = 0 Then Return "Unknown"
        Dim sVer As String = V.VerMajor.ToString("##0.00")
        If V.VerMinor > 0 Then sVer &= "." & V.VerMinor.ToString("##0")
        If V.Beta Is Nothing Then V.Beta = ""
        If Not String.IsNullOrEmpty(V.Beta.Trim) Then sVer &= " " & V.Beta.Trim
        If V.Patch Is Nothing Then V.Patch = ""
        If Not String.IsNullOrEmpty(V.Patch.Trim) Then sVer &= " " & V.Patch.Trim
        Return "ZDK " & sVer
    End Function

    'Library Version Specific Utilities
    Friend Function Translate_ZW_Lib_For_Security(ByVal LibIn As String) As Boolean
        ' Reports whether a library string maps to a known version with a major number of at least
        ' 4.5; unknown or unlisted versions give False. Major numbers compare as decimals, so 4.05
        ' is below 4.5 and gives False, while 4.54 gives True.
        If String.IsNullOrEmpty(LibIn) Then Return False
        'Remove "Z-Wave " from the lib string
        Dim sLib As String = LibIn.Trim
        sLib = Replace(sLib, "Z-Wave", "")
        Dim V1 As ZW_ConstantsEnums.ZWVersionInfo = Translate_ZW_Lib_Num(sLib)
        If V1.VerMajor + V1.VerMinor = 0 Then Return False
        If V1.VerMajor < 4.5 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Loads the command list from the embedded SimpleAVControlCommands.dat resource into
    ''' SimpleAVCommands, once: more than ten entries already present counts as loaded and returns
    ''' True at once. Each line holds a command number, a label and an optional description; lines
    ''' whose first field is not an integer of at least 1, such as a header, are skipped. The
    ''' function returns True only when more than ten commands end up loaded.
    ''' </summary>
    Friend Function Process_SimpleAVCommands() As Boolean
        If (SimpleAVCommands IsNot Nothing) AndAlso (SimpleAVCommands.Count > 10) Then
            Return True
        End If
        'Load into list here
        SimpleAVCommands = New ConcurrentDictionary(Of Integer, clsSimpleAVCommandRec)
        Dim Found1 As Boolean = False
        Dim sR As String = ""
        Found1 = GetASCIIResourceToString("SimpleAVControlCommands.dat", sR)
        If Not Found1 Then
            LogError("Unknown error retrieving and parsing the Z-Wave Simple AV Commands file.")
            Return False
        End If
        If Not (sR.Contains(vbCr) And sR.Contains(",")) Then
            LogError("(A) The Z-Wave Simple AV Commands file appears incorrect or corrupted.")
            Return False
        End If
        ' The resource text is wrapped in a stream so that TextFieldParser can split it. The
        ' parser honours quoted fields, so labels and descriptions may contain commas.
        Dim s1 As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(sR))
        Dim r1 As New Microsoft.VisualBasic.FileIO.TextFieldParser(s1)
        r1.TextFieldType = FileIO.FieldType.Delimited
        Dim delimiters(0) As String
        delimiters(0) = ","
        r1.Delimiters = delimiters
        r1.HasFieldsEnclosedInQuotes = True
        Dim CRec As clsSimpleAVCommandRec = Nothing
        While Not r1.EndOfData
            Try
                CRec = New clsSimpleAVCommandRec
                Dim flds() As String = r1.ReadFields()
                If flds Is Nothing Then Continue While
                ' TryParse writes straight into the record's CommandNo. A first field that does
                ' not parse makes the line be skipped.
                If Integer.TryParse(flds(0), CRec.CommandNo) Then
                    If CRec.CommandNo < 1 Then Continue While
                    Try
                        ' On a line that holds only a number, flds(1) throws; the empty Catch
                        ' leaves the label at its default, and the record is still added.
                        CRec.Label = flds(1)
                        If CRec.Label Is Nothing Then CRec.Label = ""
                    Catch ex As Exception
                    End Try
                    Try
                        If flds.Length > 2 Then
                            CRec.Description = flds(2)
                            If CRec.Description Is Nothing Then CRec.Description = ""
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        ' A repeated command number keeps the first record and logs the repeat.
                        If Not SimpleAVCommands.TryAdd(CRec.CommandNo, CRec) Then
                            LogDebug("Simple AV Command " & CRec.CommandNo.ToString & " could not be added to the collection.")
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    Continue While
                End If
            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                ' A malformed line is logged and skipped, and parsing carries on with the next
                ' line.
                LogDebug("Simple AV Command Data File Line " & ex.Message & "is not valid and will be skipped.")
            End Try
        End While
        LogInfo(SimpleAVCommands.Count.ToString & " Simple AV Control Command Class Control Commands have been loaded successfully.")
        If (SimpleAVCommands IsNot Nothing) AndAlso (SimpleAVCommands.Count > 10) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Node IDs are valid from 1 to 232 inclusive; 0, negative numbers and larger values fail.
    ''' </summary>
    Friend Function ValidNode(ByVal NodeID As Integer) As Boolean
        If NodeID < 1 Then Return False
        If NodeID > 232 Then Return False
        Return True
    End Function

    Friend Function ValidHomeID(ByVal HID() As Byte) As Boolean
        'HID() should have a length of 4. All four bytes cannot be zero.
        If HID Is Nothing Then Return False
        If Not HID.Length = 4 Then Return False
        If HID(0) = 0 And HID(1) = 0 And HID(2) = 0 And HID(3) = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Delegates to the numeric check. A device that is Nothing is not valid.
    ''' </summary>
    Friend Function ValidNode(ByRef dv As clsZWaveDevice) As Boolean
        If dv Is Nothing Then Return False
        Return ValidNode(dv.Node_ID)
    End Function

    ''' <summary>
    ''' For numbers this is the exact complement of ValidNode.
    ''' </summary>
    Friend Function InvalidNode(ByVal NodeID As Integer) As Boolean
        If NodeID < 1 Then Return True
        If NodeID > 232 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' For a device, Nothing gives False here as well as in ValidNode, so a device that is Nothing
    ''' counts as neither valid nor invalid.
    ''' </summary>
    Friend Function InvalidNode(ByRef dv As clsZWaveDevice) As Boolean
        If dv Is Nothing Then Return False
        Return InvalidNode(dv.Node_ID)
    End Function

    ''' <summary>
    ''' Chooses what to do when a node's information frame arrives: request its level, poll the
    ''' whole node, or do nothing. The choice depends on the manufacturer ID and, for the listed
    ''' manufacturers, on how the HomeSeer device is related to other devices. A device without
    ''' Z-Wave data or a HomeSeer device gets Do_Nothing.
    ''' </summary>
    Friend Function IsPolledorGetLevelByNIFReceipt(ByRef zd As clsZWaveDevice) As ZW_ConstantsEnums.PollNode_or_GetLevel
        If zd Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
        If zd.ZWData Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
        If zd.HSDV Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
        ' The product type must be strictly greater than 18496, so type 18496 itself falls through
        ' to the manufacturer list below.
        If zd.ZWRoot.Manufacturer_ID = 5 And zd.ZWRoot.Manufacturer_Prod_Type > 18496 Then
            'We need to Get Basic Set when the Adesso products report they can do it. They lie.
            Return ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level
        End If
        Select Case zd.ZWRoot.Manufacturer_ID
            Case 96, 99, 275, 335, 388
                Dim r1 As Object = zd.HSDV()
                If r1 Is Nothing Then Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
                ' Standalone devices get a level request; any other relationship, parent or child,
                ' gets a full node poll.
                If zd.HSDV.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Standalone Then
                    Return ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level
                Else
                    Return ZW_ConstantsEnums.PollNode_or_GetLevel.Poll_Node
                End If
        End Select
        ' Manufacturers not listed above get no action.
        Return ZW_ConstantsEnums.PollNode_or_GetLevel.Do_Nothing
    End Function

    ''' <summary>
    ''' Returns GotDV first, followed by every device in its HomeSeer association list that the
    ''' device manager can resolve. When GotDV has no HomeSeer device or no associations, the array
    ''' holds GotDV alone. A GotDV of Nothing gives Nothing.
    ''' </summary>
    Friend Function Find_Associated_Devices_Device(ByVal NodeID As Byte, ByRef GotDV As clsZWaveDevice) As clsZWaveDevice()
        If GotDV Is Nothing Then Return Nothing
        Dim zd As clsZWaveDevice = Nothing
        Dim zds As New List(Of clsZWaveDevice)
        zds.Add(GotDV)
        If GotDV.HSDV Is Nothing Then Return zds.ToArray 'returns self
        If GotDV.HSDV.AssociatedDevices(hs) Is Nothing Then Return zds.ToArray 'returns self
        If GotDV.HSDV.AssociatedDevices_Count(hs) < 1 Then Return zds.ToArray 'returns self
        For Each dvid As Integer In GotDV.HSDV.AssociatedDevices(hs)
            zd = Nothing
            Try
                ' A lookup that throws or finds nothing skips that reference, so the array never
                ' holds Nothing entries.
                zd = DM.Device_Get(dvid)
            Catch ex As Exception
                zd = Nothing
            End Try
            If zd Is Nothing Then Continue For
            zds.Add(zd)
        Next
        Return zds.ToArray
    End Function

    ''' <summary>
    ''' Collects the endpoint devices of GotDV's root. A child is first resolved to its parent, then
    ''' the root's associated devices are listed without the root itself. The result is Nothing when
    ''' GotDV or its parent is absent, and an empty array when the root has no HomeSeer device or no
    ''' associations.
    ''' </summary>
    Friend Function Find_Associated_Children(ByRef GotDV As clsZWaveDevice) As clsZWaveDevice()
        If GotDV Is Nothing Then Return Nothing
        Dim zd As clsZWaveDevice = Nothing
        Dim zds As New List(Of clsZWaveDevice)
        Dim zParent As clsZWaveDevice = Nothing
        If GotDV.PARENT Then zParent = GotDV Else zParent = GotDV.GetParent
        If zParent Is Nothing Then Return Nothing
        If zParent.HSDV Is Nothing Then Return zds.ToArray 'returns NONE
        If zParent.HSDV.AssociatedDevices(hs) Is Nothing Then Return zds.ToArray 'returns NONE
        If zParent.HSDV.AssociatedDevices_Count(hs) < 1 Then Return zds.ToArray 'returns NONE
        For Each dvid As Integer In zParent.HSDV.AssociatedDevices(hs)
            ' The root's own reference is left out, so the result holds only its children.
            If dvid = zParent.dvRef Then Continue For
            zd = Nothing
            Try
                zd = DM.Device_Get(dvid)
            Catch ex As Exception
                zd = Nothing
            End Try
            If zd Is Nothing Then Continue For
            zds.Add(zd)
        Next
        Return zds.ToArray
    End Function

    ''' <summary>
    ''' Finds every device on the given network with this node ID; there can be several, since
    ''' endpoint devices share their node's ID, as GetDestANE shows. A device matches only when both
    ''' the network's HomeID and the node ID agree. No match, an invalid node or an empty device
    ''' list gives Nothing.
    ''' </summary>
    Friend Function Find_Associated_Devices_Net(ByVal NodeID As Byte, ByRef Net As clsZWNetwork_V3dot0) As clsZWaveDevice()
        If Net Is Nothing Then Return Nothing
        If InvalidNode(NodeID) Then Return Nothing
        Dim zd As clsZWaveDevice = Nothing
        Dim ZDL As New List(Of clsZWaveDevice)
        Dim zL As List(Of clsZWaveDevice) = Net.MyDevices
        If zL Is Nothing Then Return Nothing
        If zL.Count < 1 Then Return Nothing
        For Each zd In zL
            If zd Is Nothing Then Continue For
            If zd.HomeID = Net.HomeID Then
                If zd.Node_ID = NodeID Then
                    ZDL.Add(zd)
                End If
            End If
        Next
        If ZDL.Count > 0 Then Return ZDL.ToArray
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the value bytes of a report into a number, read as a signed big-endian integer of 1, 2
    ''' or 4 bytes. Size picks the width, or the data length does when Size is none of those. The
    ''' function returns False on empty input, on a size larger than the data unless only one byte
    ''' is present, and on a conversion exception.
    ''' </summary>
    Friend Function ZWave_Bytes_to_Value(ByRef DataIn() As Byte, ByVal Size As Int16, ByRef Result As Double) As Boolean
        If DataIn Is Nothing Then Return False
        If DataIn.Length < 1 Then Return False

        ' When the size claims more bytes than arrived and only one byte is present, that byte is
        ' taken unsigned, so FF gives 255 here but -1 on the signed path below.
        If Size > 0 And Size > DataIn.Length Then
            If DataIn.Length = 1 Then
                Result = DataIn(0)
                Return True
            Else
                LogWarning("In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", but length is " & DataIn.Length.ToString & " and is=" & ZWaveAPI.Debug_Frame(DataIn))
                Return False
            End If
        End If

        ' A size of 0 or less is only logged, and the length of the data then chooses the width in
        ' the Case Else branch.
        If Size < 1 Then LogDebug("In converting Z-Wave data bytes to a value, Size is reported as " & Size.ToString & ", actual length is " & DataIn.Length.ToString & " and is=" & ZWaveAPI.Debug_Frame(DataIn))
        Try
            Dim b As Byte
            Dim fB() As Byte

            'Use the Size to get the correct [signed] type
            Select Case Size
                ' Size 1 reads the byte signed, so &HFF gives -1, as the size-less path below
                ' does for a lone byte.
                Case 1
                    'One byte signed = byte
                    b = DataIn(0)
                    Result = Convert.ToDouble(b) - If(b > 127, 256, 0)
                Case 2
                    'Two bytes signed = int16 (short)
                    ReDim fB(1)
                    Array.Copy(DataIn, 0, fB, 0, 2)
                    ' The bytes arrive most significant first, and BitConverter reads them in the
                    ' host's byte order, which is little-endian on typical PCs, so the copy is
                    ' reversed. FF 38 gives -200 and 00 E1 gives 225.
                    Array.Reverse(fB)
                    Result = CType(System.BitConverter.ToInt16(fB, 0), Double)
                    'Case 3 Will be another 32 bit variable but same as 4
                Case 4
                    ReDim fB(3)
                    ' Only the first four bytes are read; any extra trailing bytes are ignored, as
                    ' the two-byte case ignores bytes after its second.
                    Array.Copy(DataIn, 0, fB, 0, 4)
                    Array.Reverse(fB)
                    Result = CType(System.BitConverter.ToInt32(fB, 0), Double)
                Case Else
                    Select Case DataIn.Length
                        Case 1
                            Dim sB As SByte = CType(DataIn(0), SByte)
                            Result = Convert.ToDouble(sB)
                        Case 2
                            ReDim fB(1)
                            Array.Copy(DataIn, 0, fB, 0, 2)
                            Array.Reverse(fB)
                            Result = CType(System.BitConverter.ToInt16(fB, 0), Double)
                        Case 4
                            ReDim fB(3)
                            Array.Copy(DataIn, 0, fB, 0, 4)
                            Array.Reverse(fB)
                            Result = CType(System.BitConverter.ToInt32(fB, 0), Double)
                    End Select
            End Select

        Catch ex As Exception
            LogDebug("ERROR in ZWave_Bytes_to_Value: " & ex.Message)
            LogWarning("An exception converting Z-Wave data into a value was handled - Z-Wave data (e.g. temperature, watts, etc.) for a node may be incorrect.")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the Z-Wave node ID for a given dvRef
    ''' </summary>
    ''' <param name="dvRef"></param>
    ''' <returns></returns>
    Friend Function GetNode(ByVal dvRef As Integer) As Byte
        Try
            Dim zd As clsZWaveDevice = Nothing
            Try
                ' Any lookup failure gives 0, which lies outside the 1 to 232 range that ValidNode
                ' accepts, so callers can check the result with ValidNode.
                zd = DM.Device_Get(dvRef.ToString)
            Catch ex As Exception
                zd = Nothing
            End Try
            If zd Is Nothing Then Return 0

            Return zd.Node_ID
        Catch e As Exception
            Return 0
        End Try
    End Function

End Module
End Namespace
