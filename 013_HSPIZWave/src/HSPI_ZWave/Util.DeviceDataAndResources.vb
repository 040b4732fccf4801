' Utility routines for the Z-Wave plug-in's shared Util module. DeviceChildDataCopy merges
' node-wide data (CD) and per-command-class data (CI) into a child device, and gives it a HomeSeer
' device type based on its command class. ZWave_WhoAmI_Classes turns the network's per-node class
' tables into readable lists. EventActionExec_Proc is a worker loop that drains the shared
' zwEventActionQ and waits on AREV_ZWEA when the queue is idle.
' GetCooperFixedLocationsFromResource depends on GetASCIIResourceToString to fill the module-level
' FixedLocations array. The remaining helpers format names and persist per-network settings
' through hs and the INI store.
Imports System.IO
Imports Newtonsoft.Json
Imports Scheduler
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service

Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Reflection
Imports Newtonsoft.Json.Bson

Imports <xmlns:vb="http://schemas.microsoft.com/VisualBasic/2008">

Namespace HSPI_ZWave
Partial Module Util

    ''' <summary>
    ''' Most fields are filled only where the child has nothing yet, but a few are always
    ''' overwritten by newer CI or CD values. CD is dereferenced without a check, so callers must
    ''' pass a non-null one. A null CI or zdChild returns silently.
    ''' </summary>
    Friend Sub DeviceChildDataCopy(ByRef CD As clsDevicesInfo, ByRef CI As clsZWaveDataV3dot0, ByRef zdChild As clsZWaveDevice, Optional ByVal ClassTypeName As String = "")

        If CI Is Nothing Then Exit Sub
        If zdChild Is Nothing Then Exit Sub

        Try
            ' Nothing becomes "" so that Trim does not throw. A blank name then falls back to the
            ' cleaned command class name.
            If ClassTypeName Is Nothing Then ClassTypeName = ""
            If String.IsNullOrEmpty(ClassTypeName.Trim) Then
                ClassTypeName = CleanZWCommandClass(CI.CommandClass)
            End If
            ' All four name strings are normalised to "" first, because the Trim calls below would
            ' throw on Nothing.
            If zdChild.ZWRoot.Node_Location_Retrieved Is Nothing Then zdChild.ZWRoot.Node_Location_Retrieved = ""
            If zdChild.ZWRoot.Node_Name_Retrieved Is Nothing Then zdChild.ZWRoot.Node_Name_Retrieved = ""
            If CD.Node_Location_Retrieved Is Nothing Then CD.Node_Location_Retrieved = ""
            If CD.Node_Name_Retrieved Is Nothing Then CD.Node_Name_Retrieved = ""
            ' The child keeps its own location only when the node's location is blank. For
            ' example, child "Kitchen" with node "" stays "Kitchen", but child "Kitchen" with node
            ' "Hall" becomes "Hall".
            If String.IsNullOrEmpty(zdChild.ZWRoot.Node_Location_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
            ElseIf Not String.IsNullOrEmpty(CD.Node_Location_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Location_Retrieved = CD.Node_Location_Retrieved
            End If
            ' Same rule as the location: a non-blank node name always wins, and a blank one never
            ' erases the child's name.
            If String.IsNullOrEmpty(zdChild.ZWRoot.Node_Name_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
            ElseIf Not String.IsNullOrEmpty(CD.Node_Name_Retrieved.Trim) Then
                zdChild.ZWRoot.Node_Name_Retrieved = CD.Node_Name_Retrieved
            End If

            ' Associations are replaced only after the node has reported group limits and at least
            ' one group. Otherwise the child keeps whatever it already had.
            If CD.Got_Assoc_Group_Limits AndAlso CD.Associations.Num_Ass_Groups_Reported > 0 AndAlso CD.Associations.AssGroupList IsNot Nothing AndAlso CD.Associations.AssGroupList.Count > 0 Then
                Try
                    zdChild.ZWRoot.Associations = CD.Associations
                Catch ex As Exception
                End Try
            End If
            ' The version is filled only while the child's is 0. The network-wide CCVersion table
            ' is only ever raised, never lowered. A failure in that lookup is ignored, so the rest
            ' of the copy still runs.
            If zdChild.ZWData.CommandClass_Version = 0 Then
                If CI.CommandClass_Version > 0 Then
                    zdChild.ZWData.CommandClass_Version = CI.CommandClass_Version
                    Try
                        If CI.CommandClass_Version > zdChild.API.MyNetwork.CCVersion(zdChild.Node_ID, CI.CommandClass) Then
                            zdChild.API.MyNetwork.CCVersion(zdChild.Node_ID, CI.CommandClass) = CI.CommandClass_Version
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' Manufacturer ID, product ID and product type are copied together. This keeps the
            ' three values consistent, and happens only when the child has no ID and the node has
            ' a nonzero one.
            If zdChild.ZWRoot.Manufacturer_ID = 0 Then
                If CD.Manufacturer_ID > 0 Then
                    zdChild.ZWRoot.Manufacturer_ID = CD.Manufacturer_ID
                    zdChild.ZWRoot.Manufacturer_Prod_ID = CD.Manufacturer_Prod_ID
                    zdChild.ZWRoot.Manufacturer_Prod_Type = CD.Manufacturer_Prod_Type
                End If
            End If
            ' Version info is copied only when the child's Z-Wave version is still 0.0 and the
            ' node's is known.
            If zdChild.ZWRoot.Node_Version_Info._ZWave = 0.0! And CD.Node_Version_Info._ZWave <> 0.0! Then
                zdChild.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
            End If
            If zdChild.ZWRoot.Node_Version_Info._ZWave = 0.0! And CD.Node_Version_Info._ZWave <> 0.0! Then
                zdChild.ZWRoot.Node_Version_Info.CopyFrom(CD.Node_Version_Info)
            End If

            ' Because Or evaluates both sides, the child's meter support is replaced whenever CI
            ' has one. When the child has none, it takes CI's value even if that is Nothing.
            If zdChild.ZWData.Meter_Support_Obj Is Nothing Or Not CI.Meter_Support_Obj Is Nothing Then
                zdChild.ZWData.Meter_Support_Obj = CI.Meter_Support_Obj
            End If
            ' Priority order: if the child has no array, it takes CI's as is. Otherwise a
            ' non-empty CI array wins, then a non-empty CD array. If neither applies, the child's
            ' array is kept.
            If zdChild.ZWData.Support_UShort Is Nothing Then
                zdChild.ZWData.Support_UShort = CI.Support_UShort
            ElseIf Not CI.Support_UShort Is Nothing AndAlso CI.Support_UShort.Length > 0 Then
                zdChild.ZWData.Support_UShort = CI.Support_UShort
            ElseIf Not CD.Support_UShort Is Nothing AndAlso CD.Support_UShort.Length > 0 Then
                zdChild.ZWData.Support_UShort = CD.Support_UShort
            End If
            ' A negative count marks "not yet known", so only then is CI's value taken.
            If zdChild.ZWData.Door_Lock_Logging_Max_Records < 0 Then
                zdChild.ZWData.Door_Lock_Logging_Max_Records = CI.Door_Lock_Logging_Max_Records
            End If
            ' The user code count is overwritten whenever CI reports a positive count, even if the
            ' child already has one.
            If CI.User_Codes_Count > 0 Then
                zdChild.ZWData.User_Codes_Count = CI.User_Codes_Count
            End If

            ' Wake-up data is replaced when the child's is invalid, or when both minimum and
            ' maximum are 0 (treated as never reported).
            If Not zdChild.ZWRoot.WakeUp_Support.ValidData OrElse (zdChild.ZWRoot.WakeUp_Support.Minimum_Time = 0 And zdChild.ZWRoot.WakeUp_Support.Maximum_Time = 0) Then
                zdChild.ZWRoot.WakeUp_Support = CD.WakeUp_Support
            End If
            ' Z-Wave Plus info is copied only when the node has marked it valid.
            If CD.ZWPlusInfo.Populated_Valid Then
                zdChild.ZWRoot.ZWPlusInfo = CD.ZWPlusInfo
            End If

            ' Type, subtype and scale are each filled only if the child's value is 0 and CI's is
            ' positive. A later 0 from CI never clears them.
            If zdChild.ZWData.ccs_Type = 0 And CI.ccs_Type > 0 Then
                zdChild.ZWData.ccs_Type = CI.ccs_Type
            End If
            If zdChild.ZWData.ccs_SubType = 0 And CI.ccs_SubType > 0 Then
                zdChild.ZWData.ccs_SubType = CI.ccs_SubType
            End If
            If zdChild.ZWData.ccs_Scale = 0 And CI.ccs_Scale > 0 Then
                zdChild.ZWData.ccs_Scale = CI.ccs_Scale
            End If
            ' ScaleSet is only ever switched on here, never cleared.
            If CI.ScaleSet Then
                zdChild.ZWData.ScaleSet = True
            End If

            ' The type is rewritten only for an existing HomeSeer device that has no type or the
            ' No_API placeholder. A richer type set earlier is never downgraded.
            If Not zdChild.HSDV Is Nothing Then
                If zdChild.DeviceType Is Nothing OrElse zdChild.DeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API Then
                    ' update the devicetype to something more informational
                    Dim hdt As New DeviceTypeInfo_m.DeviceTypeInfo()
                    ' Default for unlisted classes: Plug_In API, type 0, and the command class
                    ' number as the subtype.
                    hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                    hdt.Device_Type = 0
                    hdt.Device_SubType = Convert.ToInt32(CI.CommandClass)
                    ' Each thermostat class maps to the Thermostat API with a fixed device type,
                    ' subtype 0 and a short description. Setpoint and multilevel sensor are the
                    ' exceptions.
                    Select Case CI.CommandClass
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Fan_Mode
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Fan_Mode_Set
                            hdt.Device_SubType = 0
                            hdt.Device_SubType_Description = "Fan Mode"
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Fan_State
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Fan_Status
                            hdt.Device_SubType = 0
                            hdt.Device_SubType_Description = "Fan Status"
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Mode
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Mode_Set
                            hdt.Device_SubType = 0
                            hdt.Device_SubType_Description = "Mode"
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Operating_State
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Operating_State
                            hdt.Device_SubType = 0
                            hdt.Device_SubType_Description = "Operating State"
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Setback
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setback
                            hdt.Device_SubType = 0
                            hdt.Device_SubType_Description = "Setback"
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Setpoint
                            hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                            hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setpoint
                            ' The subtype is the setpoint type from ccs_Type. The description is
                            ' the enum member name with underscores turned into spaces. A name
                            ' beginning with "v" loses its first three characters. If ccs_Type is
                            ' not a defined member, ToString yields the number itself.
                            hdt.Device_SubType = CInt(CI.ccs_Type)
                            Dim sval As String = CType(CInt(CI.ccs_Type), ZW_ConstantsEnums.ZW_Thermostat_Setpoint_Set_Type).ToString
                            sval = Replace(sval, "_", " ")
                            If sval.ToLower().StartsWith("v") Then
                                sval = sval.Substring(3)
                            End If
                            hdt.Device_SubType_Description = sval
                        ' On a thermostat node, a multilevel sensor becomes the thermostat's
                        ' temperature device. Otherwise it stays Plug_In with type 0. Both
                        ' branches use ccs_Type as the subtype and the sensor type's text as the
                        ' description.
                        Case Zensys.ZWave.CommandClasses.Types.Sensor_Multilevel
                            If zdChild.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Thermostat Then
                                hdt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
                                hdt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Temperature
                                hdt.Device_SubType = CInt(CI.ccs_Type)
                                hdt.Device_SubType_Description = Get_Multilevel_Sensor_Type_String(CType(CInt(CI.ccs_Type), ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type))
                            Else
                                hdt.Device_Type = 0
                                hdt.Device_SubType = CInt(CI.ccs_Type)
                                hdt.Device_SubType_Description = Get_Multilevel_Sensor_Type_String(CType(CInt(CI.ccs_Type), ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type))
                            End If
                        ' Thermostat_Heating and Climate_Control_Schedule keep the default Plug_In
                        ' type built above.
                        Case Zensys.ZWave.CommandClasses.Types.Thermostat_Heating
                        Case Zensys.ZWave.CommandClasses.Types.Climate_Control_Schedule
                    End Select
                    ' The new type reaches HomeSeer only through this setter. The hdt object is
                    ' only built, never sent, when the guard above fails.
                    zdChild.HSDV.DeviceType_Set(hs) = hdt
                End If
            End If
        Catch ex As Exception
            ' Fields already copied before the exception stay changed. The remaining steps are
            ' skipped.
            LogError("Error, exception processing child data copy () = " & ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Sets the interface, then marks the device as the root parent, then sets its address. A null
    ''' device is ignored.
    ''' </summary>
    Friend Sub DeviceParentDataSet(ByRef zd As clsZWaveDevice)
        If zd Is Nothing Then Exit Sub

        zd.Interface_Set()
        zd.ZWData.Relationship = Enums.eRelationship.Parent_Root
        zd.Address_Set()

    End Sub

    ''' <summary>
    ''' Clears all value/status pairs of a HomeSeer device. Exceptions are swallowed, so callers get
    ''' no signal of failure.
    ''' </summary>
    Friend Sub DeviceVSP_ClearAll(ByVal dvRef As Integer)
        Try
            hs.DeviceVSP_ClearAll(dvRef, True)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as DeviceVSP_ClearAll but for the graphic pairs; errors are swallowed as well.
    ''' </summary>
    Friend Sub DeviceVGP_ClearAll(ByVal dvRef As Integer)
        Try
            hs.DeviceVGP_ClearAll(dvRef, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills four ByRef strings from the network's per-node class tables. A missing device or
    ''' network yields four empty strings. The secure lists are rebuilt only when the node supports
    ''' the Security class; otherwise SuppSec and ControlSec keep whatever the caller passed in.
    ''' </summary>
    Friend Sub ZWave_WhoAmI_Classes(ByRef zd As clsZWaveDevice, ByRef Support As String, ByRef SuppSec As String, ByRef Control As String, ByRef ControlSec As String)
        ' show the string versions of the classes this device supports
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        If zd Is Nothing Then
            Support = ""
            SuppSec = ""
            Control = ""
            ControlSec = ""
            Exit Sub
        End If

        zNet = DM.Network_Get_30(zd.HomeID)
        If zNet Is Nothing Then
            Support = ""
            SuppSec = ""
            Control = ""
            ControlSec = ""
            Exit Sub
        End If

        ' Entries are joined with bare commas first, so the separator can be widened later in one
        ' pass.
        Support = ""
        If zNet.Classes_Supported(zd.Node_ID) IsNot Nothing AndAlso zNet.Classes_Supported(zd.Node_ID).Length > 0 Then
            For i As Integer = 0 To zNet.Classes_Supported(zd.Node_ID).Length - 1
                If StringIsNullOrEmpty(Support) Then
                    Support = zNet.Classes_Supported(zd.Node_ID)(i).ToString
                Else
                    Support = Support & "," & zNet.Classes_Supported(zd.Node_ID)(i).ToString
                End If
            Next
        End If
        If Support Is Nothing Then Support = ""
        If Not String.IsNullOrEmpty(Support) Then
            ' The prefix must be stripped before underscores become spaces, or it would no longer
            ' match. For example, "COMMAND_CLASS_SWITCH_BINARY,COMMAND_CLASS_BASIC" becomes
            ' "SWITCH BINARY, BASIC".
            Support = Replace(Support, "COMMAND_CLASS_", "")
            Support = Replace(Support, "_", " ")
            Support = Replace(Support, ",", ", ")
        End If

        Control = ""
        If zNet.Classes_Controlled(zd.Node_ID) IsNot Nothing AndAlso zNet.Classes_Controlled(zd.Node_ID).Length > 0 Then
            For i As Integer = 0 To zNet.Classes_Controlled(zd.Node_ID).Length - 1
                If StringIsNullOrEmpty(Control) Then
                    Control = zNet.Classes_Controlled(zd.Node_ID)(i).ToString
                Else
                    Control = Control & "," & zNet.Classes_Controlled(zd.Node_ID)(i).ToString
                End If
            Next
        End If
        If Control Is Nothing Then Control = ""
        If Not String.IsNullOrEmpty(Control) Then
            ' Same prefix, underscore and comma clean-up as for the supported list.
            Control = Replace(Control, "COMMAND_CLASS_", "")
            Control = Replace(Control, "_", " ")
            Control = Replace(Control, ",", ", ")
        End If


        ' Any exception in the secure section replaces SuppSec with the error text. ControlSec is
        ' then left at whatever point it had reached.
        Try
            If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Security) Then
                SuppSec = ""
                If zNet.Classes_Supported_Secure(zd.Node_ID) IsNot Nothing AndAlso zNet.Classes_Supported_Secure(zd.Node_ID).Length > 0 Then
                    For i As Integer = 0 To zNet.Classes_Supported_Secure(zd.Node_ID).Length - 1
                        If StringIsNullOrEmpty(SuppSec) Then
                            SuppSec = zNet.Classes_Supported_Secure(zd.Node_ID)(i).ToString
                        Else
                            SuppSec = SuppSec & "," & zNet.Classes_Supported_Secure(zd.Node_ID)(i).ToString
                        End If
                    Next
                End If
                If SuppSec Is Nothing Then SuppSec = ""
                If Not String.IsNullOrEmpty(SuppSec) Then
                    ' Same formatting as the unsecured lists.
                    SuppSec = Replace(SuppSec, "COMMAND_CLASS_", "")
                    SuppSec = Replace(SuppSec, "_", " ")
                    SuppSec = Replace(SuppSec, ",", ", ")
                End If

                ControlSec = ""
                If zNet.Classes_Controlled_Secure(zd.Node_ID) IsNot Nothing AndAlso zNet.Classes_Controlled_Secure(zd.Node_ID).Length > 0 Then
                    For i As Integer = 0 To zNet.Classes_Controlled_Secure(zd.Node_ID).Length - 1
                        If StringIsNullOrEmpty(ControlSec) Then
                            ControlSec = zNet.Classes_Controlled_Secure(zd.Node_ID)(i).ToString
                        Else
                            ControlSec = ControlSec & "," & zNet.Classes_Controlled_Secure(zd.Node_ID)(i).ToString
                        End If
                    Next
                End If
                If ControlSec Is Nothing Then ControlSec = ""
                If Not String.IsNullOrEmpty(ControlSec) Then
                    ' Same formatting again for the secure controlled classes.
                    ControlSec = Replace(ControlSec, "COMMAND_CLASS_", "")
                    ControlSec = Replace(ControlSec, "_", " ")
                    ControlSec = Replace(ControlSec, ",", ", ")
                End If

            End If
        Catch ex As Exception
            SuppSec = "(ERROR " & ex.Message & ")"
        End Try


    End Sub

    ''' <summary>
    ''' Runs as a dedicated thread and processes one queued action per pass. A FALSE result from
    ''' Handle_Real is logged at both debug and warning level. An exception is logged and the loop
    ''' moves on. A thread abort ends it quietly, while any other exception outside the per-action
    ''' handler ends the loop after logging.
    ''' </summary>
    Friend Sub EventActionExec_Proc()
        Dim EA As EvACT_ZWAVE
        Try

            ' The loop has no exit condition; it ends only through an exception such as a thread
            ' abort.
            While 1 = 1

                If Not zwEventActionQ Is Nothing Then
                    If zwEventActionQ.Count > 0 Then
                        LogDebug("Handling Event Action")
                        EA = Nothing
                        ' Only one item is taken per pass, so DoEvents and the empty-queue check
                        ' run between actions.
                        EA = CType(zwEventActionQ.Dequeue, EvACT_ZWAVE)

                        If Not EA Is Nothing Then
                            Try
                                If Not EA.Handle_Real() Then
                                    LogDebug("A Z-Wave action in the event " & EventName(EA.evRef) & " returned FALSE")
                                    LogWarning("A Z-Wave action in the event " & EventName(EA.evRef) & " returned an incomplete (failed) result.")
                                End If
                            Catch ex As Exception
                                LogDebug("Exception executing Z-Wave Event Action for " & EventName(EA.evRef) & ": " & ex.Message)
                            End Try
                        End If


                    End If
                End If


                ' yield to other waiting threads to avoid timeout on thread quit.
                Application.DoEvents()

                ' If our Q is empty, we can wait for work.
                If zwEventActionQ.Count = 0 Then
                    ' When idle, the thread sleeps until AREV_ZWEA is set or 5000 ms pass. A
                    ' producer that enqueues without setting the event is therefore served within
                    ' about 5 seconds.
                    AREV_ZWEA.Reset()
                    AREV_ZWEA.WaitOne(5000, True)
                End If
            End While

        Catch ex2 As System.Threading.ThreadAbortException
            Exit Sub
        Catch ex As Exception
            LogError("Exception in EventActionExec for Z-Wave: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Looks up the embedded resource "HSPI_ZWave." &amp; resname and decodes its bytes as ASCII
    ''' into Data. It returns True on success. On any failure it logs, returns False and leaves Data
    ''' as "".
    ''' </summary>
    Friend Function GetASCIIResourceToString(ByVal resname As String, ByRef Data As String) As Boolean
        Dim ass As Assembly = Assembly.GetExecutingAssembly()
        Dim S As System.IO.Stream
        Dim bytAry As Byte()
        Data = ""
        Dim br As Integer
        Try
            S = ass.GetManifestResourceStream("HSPI_ZWave." & resname)
        Catch ex As Exception
            LogError("Error Creating resource file stream for " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try
        If S Is Nothing Then
            LogError("Error Creating resource file stream for " & resname & ", the resource was not found.")
            Return False
        End If
        ' ReDim takes an upper bound, so the buffer has one spare byte. Only the br bytes actually
        ' read are decoded, so the spare byte never reaches Data.
        ReDim bytAry(CInt(S.Length))
        Try
            ' A single Read call is made, and br records how many bytes it actually delivered.
            br = S.Read(bytAry, 0, CInt(S.Length))
        Catch ex As Exception
            LogError("Error Reading resource stream from " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            Data = Data & System.Text.Encoding.ASCII.GetString(bytAry, 0, br)
        Catch ex As Exception
            LogError("Error Writing bytes from stream resource " & resname & ", Error returned is " & ex.Message)
            Return False
        End Try

        Try
            S.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the 1-based index-th field of st split on sep, or "" when there is no such field.
    ''' For example, MidString("a,b,c", 2, ",") skips "a" (pStart moves to 3), finds the comma at 4,
    ''' and returns "b". Index 3 reaches the end with pCount 3 and returns Mid$(st, 5) = "c". Index
    ''' 0 or 4 returns "".
    ''' </summary>
    Friend Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String

        Dim p1 As Integer
        Dim pCount As Integer
        Dim pStart As Integer
        ' Any runtime error is skipped rather than raised, so bad input yields a partial or empty
        ' result.
        On Error Resume Next

        pStart = 1
        pCount = 1
        While 1 = 1
            p1 = InStr(pStart, st, sep)
            If p1 = 0 Then
                If pCount = index Then
                    MidString = Mid$(st, pStart)
                Else
                    MidString = ""
                End If
                Exit While
            Else
                If pCount = index Then
                    Return Mid$(st, pStart, p1 - pStart)
                Else
                    pCount += 1
                    pStart = p1 + Len(sep)
                End If
            End If
        End While


    End Function

    ''' <summary>
    ''' Fills FixedLocations from the embedded resource. Errors are logged, and startup goes on
    ''' without the list.
    ''' </summary>
    Friend Sub RestoreSettings_Cooper()
        ' ok, set up the fixed locations array.
        LogDebug("RestoreSettings, populating Fixed Locations array.")
        Try
            GetCooperFixedLocationsFromResource()
        Catch ex As Exception
            LogError("(RestoreSettings) Reading Fixed Locations: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns a printable string. An evRef below 1, a missing hs, or an hs exception each
    ''' yields a bracketed placeholder that includes the ref.
    ''' </summary>
    Friend Function EventName(ByVal evRef As Integer) As String
        If evRef < 1 Then
            Return "(Invalid evRef)"
        End If
        If hs Is Nothing Then Return "(No HomeSeer, evRef=" & evRef.ToString & ")"

        Try
            Return hs.EventName(evRef)
        Catch ex As Exception

        End Try

        Return "(HomeSeer Error, evRef=" & evRef.ToString & ")"
    End Function
    ''' <summary>
    ''' Joins Location2, Location and Name with single spaces, skipping blank parts. For example,
    ''' "First", " Kitchen " and "Lamp" give "First Kitchen Lamp". With Location2 blank, the result
    ''' is "Kitchen Lamp". Passing Nothing for each property read means no HomeSeer call is made.
    ''' </summary>
    Friend Function DeviceNameNoHomeSeer(ByRef dv As Scheduler.Classes.DeviceClass) As String
        Dim s1 As String = ""
        Dim s2 As String = ""
        If dv Is Nothing Then
            LogDebug("DeviceNameNoHomeSeer, invalided ref passed.")
            Return "(Invalid Ref)"
        End If

        s1 = dv.Location2(Nothing)
        If s1 Is Nothing Then s1 = ""
        s2 = dv.Location(Nothing)
        If s2 Is Nothing Then s2 = ""
        If Not String.IsNullOrEmpty(s2.Trim) Then
            If Not String.IsNullOrEmpty(s1.Trim) Then
                s1 = s1 & " " & s2.Trim
            Else
                s1 = s2.Trim
            End If
        End If
        s2 = dv.Name(Nothing)
        If s2 Is Nothing Then s2 = ""
        If Not String.IsNullOrEmpty(s2.Trim) Then
            If Not String.IsNullOrEmpty(s1.Trim) Then
                s1 = s1 & " " & s2.Trim
            Else
                s1 = s2.Trim
            End If
        End If

        Return s1
    End Function

    ''' <summary>
    ''' Entries in the resource must be separated by commas. CR and LF are removed, not turned into
    ''' separators, so "A,B" + newline + "C" yields "A" and "BC". A missing or blank resource leaves
    ''' FixedLocations unchanged.
    ''' </summary>
    Private Sub GetCooperFixedLocationsFromResource()
        Dim res As Boolean = False
        Dim Data As String = ""
        Dim sa As New List(Of String)
        Dim ssplit() As String

        res = GetASCIIResourceToString("CooperFixedLocations.txt", Data)
        If Not res Then
            Exit Sub
        End If

        If Data Is Nothing Then Data = ""
        If String.IsNullOrEmpty(Data.Trim) Then
            Exit Sub
        End If
        Data = Replace(Data, vbCr, "")
        Data = Replace(Data, vbLf, "")
        ssplit = Split(Data, ",")
        If ssplit Is Nothing Then Exit Sub
        For i As Integer = 0 To ssplit.Length - 1
            If ssplit(i) Is Nothing Then ssplit(i) = ""
            ' Blank and whitespace-only fields, such as the one after a trailing comma, are
            ' dropped.
            If Not String.IsNullOrEmpty(ssplit(i).Trim) Then
                sa.Add(ssplit(i).Trim)
            End If
        Next

        ' An empty list gives a zero-length array rather than Nothing.
        ReDim FixedLocations(sa.Count - 1)
        FixedLocations = sa.ToArray()

    End Sub

    ''' <summary>
    ''' Writes four network options under the INI section "Net_" followed by the HomeID, so each
    ''' network keeps separate settings. A null network writes nothing.
    ''' </summary>
    Friend Sub SaveNetworkOptionsSettings(ByRef zNet As clsZWNetwork_V3dot0)
        Try
            If zNet Is Nothing Then Exit Sub
            SaveINISetting("Net_" & zNet.HomeID, "gZwavePollFailures", zNet.gZwavePollFailures.ToString)
            SaveINISetting("Net_" & zNet.HomeID, "NoHSZWave", zNet.gNoHSZWave.ToString)
            SaveINISetting("Net_" & zNet.HomeID, "AlwaysAllowNonSceneDevices", zNet.AlwaysAllowNonSceneDevices.ToString)
            SaveINISetting("Net_" & zNet.HomeID, "LogZWPollErrors", zNet.gLogZWPollErrors.ToString)
        Catch ex As Exception
            ' The HomeID is read again inside its own Try, so a failure there still produces a log
            ' line, marked "(Unknown)".
            Dim s As String = ""
            Try
                s = zNet.HomeID
            Catch ex2 As Exception
                s = "(Unknown)"
            End Try
            LogError("Exception saving network options for network " & s & " :=" & ex.Message)
        End Try
    End Sub

End Module
End Namespace
