' Builds an HTML audit report for one Z-Wave device, checking whether HomeSeer can reach the node,
' exchange data with it, and whether its neighbors and associations look sound. ZWave_Audit_Node
' finds the device's parent, validates the node and home IDs, and looks up the network. It then
' runs its checks in a fixed order: a no-operation frame, a two-way query chosen from the node's
' command classes, the neighbor rating and list, association groups and the controller interfaces
' they point to, and scene controller settings. Every finding goes into one StringBuilder through
' WriteTerm, and several failures end the report early. Get_Multilevel_Sensor_Type_String is a
' separate lookup that turns a multilevel sensor type into display text.
Option Strict Off

Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Threading.Thread
Imports System.Text
Imports System.Web.SessionState

Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports System.Web.UI.WebControls
Imports Zensys.ZWave.CommandClasses
Imports cctypes = Zensys.ZWave.CommandClasses.Types

Imports HSPI_ZWave.Web_UI_Util


Namespace HSPI_ZWave

Partial Module Util

    ''' <summary>
    ''' This function generates a report for new end users checking if Z-Wave basics
    ''' like listening state, communication to the Z-Wave node, and node routing are
    ''' functioning properly, or if there may be issues that need to be resolved.
    ''' </summary>
    Friend Function ZWave_Audit_Node(ByRef zd As clsZWaveDevice) As String
        ' A missing device returns a plain message with no HTML header, because the header needs
        ' the node ID and device name.
        If (zd Is Nothing) Then Return "Z-Wave device passed to the Audit function was NOTHING."

        Dim sb As New System.Text.StringBuilder

        ' bFrame records the result of each communication step, sAssHow names the query method
        ' tried, and bNeigh is reused first for the neighbor list and then for each association
        ' group to print a heading once.
        Dim bFrame As Boolean = False
        Dim sAssHow As String = ""

        Dim sNeighbor As String = ""
        Dim bNeigh As Boolean = False
        Dim NetInfo As clsZWNetwork_V3dot0 = Nothing
        Dim zdAssDev As clsZWaveDevice = Nothing

        ' Association checks use zdAssDev. That is zd itself when zd is flagged as the parent,
        ' otherwise the parent device. An endpoint child is therefore audited through the
        ' associations of its physical node.
        If (zd.PARENT) Then
            zdAssDev = zd
        Else
            zdAssDev = zd.GetParent()
        End If

        ' Returned before any HTML is written, so the caller gets only this sentence.
        If (zdAssDev Is Nothing) Then Return "Could not find Parent for Z-Wave device passed to the Audit function."

        ' The bold navy heading is written before validation, so even the early returns below
        ' carry the device name and node ID.
        sb.Append("<br>" & vbCrLf)
        sb.Append(HTML_StartFont("#000080") & "<b>")
        sb.Append("Auditing node " & zd.Node_ID.ToString & " (" & DeviceName(zd) & ") ..." & "<br>" & vbCrLf)
        sb.Append("</b></font>")
        sb.Append("<br>" & vbCrLf)

        Try

            ' An invalid node ID or home ID stops the audit at once, because every later step
            ' addresses the node on its network.
            If (InvalidNode(zd.Node_ID)) Then
                sb.Append(DeviceName(zd) & " has an invalid Node ID so it cannot be audited." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            If (ValidHomeID(zd.HomeIDRaw) = False) Then
                sb.Append(DeviceName(zd) & " has an invalid Home ID (network) so it cannot be audited." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            ' A lookup that throws is handled the same as a network that is not found, so the user
            ' gets the message below instead of the outer error block.
            Try
                NetInfo = DM.Network_Get_30(zd.HomeID)
            Catch ex As Exception
                NetInfo = Nothing
            End Try

            If (NetInfo Is Nothing) Then
                sb.Append(DeviceName(zd) & " cannot be audited because its Z-Wave Network (" & zd.HomeID & ") could not be found." & "<br>" & vbCrLf)
                Return sb.ToString
            End If

            bFrame = False

            ' Both branches send the same no-operation frame. Listening only changes how a failure
            ' is reported: red for a listening node, plain for a non-listening node that may be
            ' asleep. A failed frame does not stop the audit.
            If (NetInfo.gZWave.IsListener(zd) = True) Then
                'Device is a listening node, so a No Operation frame can be sent
                bFrame = zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                If (bFrame = True) Then
                    WriteTerm("HomeSeer was able to send a frame to the node.", sb)
                Else
                    WriteTerm("HomeSeer was NOT able to send a frame to the node.", sb, "#FF0000")
                End If
            Else
                bFrame = zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                If (bFrame = True) Then
                    WriteTerm("HomeSeer was able to send a frame to the node.", sb)
                Else
                    WriteTerm("HomeSeer was not able to send a frame to the node because it is a non-listening node and may be asleep.", sb)
                End If
            End If

            'Use query message to test node communication and possibly node routing (if system is using node routing)

            sAssHow = ""
            ' Only the first matching branch of this chain picks the query. The order is
            ' non-listening, manufacturer info, version, association, multi-instance association,
            ' then BasicType 3. Manufacturer and version classes are checked on zd, and the
            ' association classes on zdAssDev.
            bFrame = False
            If (NetInfo.gZWave.IsListener(zd) = False) Then
                sAssHow = "None - Non-Listening Node"
                bFrame = False
            ElseIf (zd.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_MANUFACTURER_SPECIFIC)) Then
                sAssHow = "MFG Information"
                bFrame = zd.API.App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_GET_Boolean(zd.Node_ID)
            ElseIf (zd.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_VERSION)) Then
                sAssHow = "Version Information"
                ' The version report counts as a reply only when its _ZWave value is nonzero. A
                ' report left at 0.0 is treated as no answer.
                Dim VersionInfo As Class_NoObfuscation.ZWaveVersionInfo = zd.API.App.VERSION_VERSION_GET_Real(zd, False)
                If (VersionInfo._ZWave = 0.0!) Then
                    bFrame = False
                Else
                    bFrame = True
                End If
            ElseIf (zdAssDev.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_ASSOCIATION)) Then
                sAssHow = "Association Information"
                ' Reads association group 1. The last argument selects the multi-instance form,
                ' and only the Success flag of the result is used here.
                bFrame = zdAssDev.API.App.ASSOCIATION_ASSOCIATIONS_GET(zdAssDev, 1, False).Success
            ElseIf (zdAssDev.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION)) Then
                sAssHow = "Association Information"
                bFrame = zdAssDev.API.App.ASSOCIATION_ASSOCIATIONS_GET(zdAssDev, 1, True).Success
            ElseIf ((NetInfo.gZWave.ZWMain IsNot Nothing) AndAlso (NetInfo.gZWave.ZWMain.LocalRoot(zd.Node_ID) IsNot Nothing)) AndAlso (NetInfo.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType = 3) Then
                sAssHow = "None - Slave Node"
                bFrame = False
            Else
                sAssHow = "None"
                bFrame = False
            End If

            ' sAssHow decides whether a failure ends the report. A non-listening node, or a query
            ' that was attempted and failed, returns here. "Slave node" and plain "None" write a
            ' red note and go on to the neighbor checks. Example: a node with the Version class
            ' that reports _ZWave 0 gives "Version Information" with bFrame False, so the last
            ' branch prints the method and returns.
            If (bFrame = True) Then
                WriteTerm("HomeSeer was able to query the node and receive information back from it.", sb)
            Else
                If (String.IsNullOrEmpty(sAssHow)) Then
                    WriteTerm("HomeSeer encountered an error in attempting to transmit and receive from the node.", sb, "#FF0000")
                    Return sb.ToString
                ElseIf (sAssHow.ToLower.Contains("non-listening node")) Then
                    WriteTerm("HomeSeer cannot test two-way communication with the node because it is a non-listening node.", sb)
                    Return sb.ToString
                ElseIf (sAssHow.ToLower.Contains("slave node")) Then
                    WriteTerm("HomeSeer could not find a command class that should have returned information from the node, so node routing could not be tested - the node is a slave.", sb, "#FF0000")
                ElseIf (sAssHow.ToLower.Trim = "none") Then
                    WriteTerm("HomeSeer could not find a command class that should have returned information from the node, so node routing could not be tested.", sb, "#FF0000")
                Else
                    WriteTerm("HomeSeer attempted two-way communication with the node to test routing and was NOT successful - method used: " & sAssHow, sb, "#FF0000")
                    Return sb.ToString
                End If
            End If

            'Obtain the node's neighbor rating information
            Dim nNeigh As Integer = 0
            ' rNeigh is a structure, so its Rating field can be set directly in the Catch below
            ' without creating it first.
            Dim rNeigh As ZW_ConstantsEnums.strNeighbor_Rating
            Dim strNeigh As String = "" 'Poor, Acceptable, Excellent, Unknown

            ' The Not makes this branch run only when gZWave, ZWMain and the node's LocalRoot
            ' entry all exist and BasicType is 1 or 2. Any other BasicType, or any missing part,
            ' goes on to compute the rating and neighbor list.
            If (Not ((NetInfo.gZWave Is Nothing) OrElse (NetInfo.gZWave.ZWMain Is Nothing) OrElse (NetInfo.gZWave.ZWMain.LocalRoot(zd.Node_ID) Is Nothing) OrElse ((NetInfo.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType <> 1) AndAlso (NetInfo.gZWave.ZWMain.LocalRoot(zd.Node_ID).BasicType <> 2)))) Then
                strNeigh = "Neighbor Information is not Applicable for this node type."
                WriteTerm("The node's neighbor rating is: " & strNeigh, sb)
            Else
                ' nNeigh is reset to 0 and passed in so Neighbor_Count_Rating can supply the
                ' count. If the call throws, nNeigh becomes -1 and the rating becomes Unknown, and
                ' the Unknown case prints no count.
                Try
                    nNeigh = 0
                    rNeigh = Neighbor_Count_Rating(zd, nNeigh)
                Catch ex As Exception
                    nNeigh = -1
                    rNeigh.Rating = ZW_ConstantsEnums.eNeighbor_Rating.Unknown
                End Try

                ' Poor and Unknown are written in red, while Acceptable and Excellent use the
                ' default colour. A rating outside these four cases writes nothing.
                Select Case (rNeigh.Rating)
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Unknown
                        strNeigh = "Unknown"
                        WriteTerm("The node's neighbor rating is: " & strNeigh, sb, "#FF0000")
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Poor
                        strNeigh = "Poor"
                        ' IIf picks singular or plural. For example, nNeigh 1 gives "with 1
                        ' neighbor." and nNeigh 3 gives "with 3 neighbors."
                        WriteTerm("The node's neighbor rating is: " & strNeigh & " with " & nNeigh.ToString & IIf(nNeigh = 1, " neighbor.", " neighbors."), sb, "#FF0000")
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Acceptable
                        strNeigh = "Acceptable"
                        WriteTerm("The node's neighbor rating is: " & strNeigh & " with " & nNeigh.ToString & IIf(nNeigh = 1, " neighbor.", " neighbors."), sb)
                    Case ZW_ConstantsEnums.eNeighbor_Rating.Excellent
                        strNeigh = "Excellent"
                        WriteTerm("The node's neighbor rating is: " & strNeigh & " with " & nNeigh.ToString & IIf(nNeigh = 1, " neighbor.", " neighbors."), sb)
                End Select

                'Obtain the node's list of neighboring nodes
                bNeigh = False
                Dim Neighbors() As Byte = Nothing

                ' The neighbor array holds node IDs. A Nothing or empty result prints nothing at
                ' all, not even the heading.
                Neighbors = zd.API.App.Get_Neighbor_List_Array(zd)

                If (Neighbors Is Nothing) Then
                    'Empty Neighbor Cache
                ElseIf (Neighbors.Count < 1) Then
                    'Empty Neighbor Cache
                Else
                    ' Invalid IDs and nodes with no reference string are skipped. The heading is
                    ' written just before the first entry that will print, so a list whose entries
                    ' are all skipped leaves no heading.
                    For Each bNode As Byte In Neighbors
                        If (ValidNode(bNode)) Then
                            sNeighbor = ""
                            sNeighbor = NetInfo.gZWave.Get_ZWave_Node_Reference(bNode)
                            If (String.IsNullOrEmpty(sNeighbor) = False) Then
                                If (bNeigh = False) Then
                                    WriteTerm("Neighboring nodes to " & DeviceName(zd) & ":", sb)
                                    bNeigh = True
                                End If

                                ' A reference the network marks "INVALID/MISSING" is shown in red,
                                ' and any other reference in green.
                                If (sNeighbor.ToUpper.Contains("INVALID/MISSING")) Then
                                    WriteTerm(AddNBSP(6) & sNeighbor, sb, "#FF0000")
                                Else
                                    WriteTerm(AddNBSP(6) & sNeighbor, sb, "#008000")
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            'Verify if the parent node is associated with its Z-Wave interface(s)
            If ((zdAssDev.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_ASSOCIATION)) Or (zdAssDev.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION))) Then
                ' bAss tracks whether the current group printed at least one member. AssInterfaces
                ' gathers the distinct controller-interface node IDs found across all groups, for
                ' the interface checks after the loop.
                Dim bAss As Boolean = False
                Dim AssInfo As ZW_ConstantsEnums.Get_Associations_Return
                Dim AssInterfaces As New List(Of Byte)

                WriteTerm("This node supports associations on the following groups:", sb)

                ' Groups are listed only when the node has reported a group count above zero and
                ' the group list exists. Both kinds of missing data print the same red note.
                If (zdAssDev.ZWRoot.Associations.Num_Ass_Groups_Reported > 0) Then
                    If (zdAssDev.ZWRoot.Associations.AssGroupList IsNot Nothing) Then
                        For Each bAssGrp In zdAssDev.ZWRoot.Associations.AssGroupList
                            bNeigh = False
                            bAss = False

                            ' Each group is queried live. The multi-instance form is used whenever
                            ' zdAssDev supports the multi-instance association class.
                            AssInfo = zdAssDev.API.App.ASSOCIATION_ASSOCIATIONS_GET(zdAssDev, bAssGrp,
                                                   zdAssDev.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_MULTI_INSTANCE_ASSOCIATION))
                            If (AssInfo.Success = True) Then
                                If (AssInfo.NodeList IsNot Nothing) AndAlso (AssInfo.NodeList.Length > 0) Then
                                    For n As Integer = 0 To AssInfo.NodeList.Length - 1
                                        With (AssInfo.NodeList(n))
                                            If (ValidNode(.Node)) Then
                                                ' A controller interface is recorded as soon as its
                                                ' node ID is valid, even if no reference string is
                                                ' found for it below. The interface check can
                                                ' therefore count a member that is never printed.
                                                If (NetInfo.gZWave.IsControllerInterface(.Node)) Then
                                                    If (AssInterfaces.Contains(.Node) = False) Then
                                                        AssInterfaces.Add(.Node)
                                                    End If
                                                End If

                                                sNeighbor = ""
                                                sNeighbor = NetInfo.gZWave.Get_ZWave_Node_Reference(.Node)
                                                ' Members on an endpoint get a suffix. For example,
                                                ' endpoint 2 turns the reference into "... (EP 2)",
                                                ' while endpoint 0 leaves it unchanged.
                                                If ((String.IsNullOrEmpty(sNeighbor) = False) AndAlso (.Endpoint > 0)) Then
                                                    sNeighbor &= " (EP " & .Endpoint.ToString & ")"
                                                End If
                                                If (String.IsNullOrEmpty(sNeighbor) = False) Then
                                                    If (bNeigh = False) Then
                                                        WriteTerm(AddNBSP(6) & "Group " & bAssGrp.ToString & ":", sb)
                                                        bNeigh = True
                                                    End If

                                                    bAss = True

                                                    If (sNeighbor.ToUpper.Contains("INVALID/MISSING")) Then
                                                        WriteTerm(AddNBSP(12) & sNeighbor, sb, "#FF0000")
                                                    Else
                                                        WriteTerm(AddNBSP(12) & sNeighbor, sb, "#008000")
                                                    End If
                                                End If
                                            End If
                                        End With
                                    Next
                                End If
                            End If

                            ' Shown when the query failed, returned no members, or none of its
                            ' members could be printed.
                            If (bAss = False) Then
                                WriteTerm(AddNBSP(6) & "Group " & bAssGrp.ToString & " - No nodes are associated to this group.", sb)
                            End If
                        Next
                    Else
                        WriteTerm(AddNBSP(6) & "Node is missing Association Groups information.", sb, "#FF0000")
                    End If
                Else
                    WriteTerm(AddNBSP(6) & "Node is missing Association Groups information.", sb, "#FF0000")
                End If

                If (AssInterfaces.Count > 0) Then
                    ' Interface checks run only when zd has its own ZWRoot, and only if at least
                    ' one group pointed at a controller interface.
                    If (zd.ZWRoot IsNot Nothing) Then 'Verify that the device that's being viewed is the main Z-Wave device (if it is for an endpoint, it can't have an association group with more than one endpoint of the same physical node)
                        Dim nZWIFNode As Byte = 0

                        ' NetInfo indexed by the node ID gives the interface node to compare
                        ' against. When that value is not a valid node ID, the network
                        ' controller's node is used instead.
                        If (ValidNode(NetInfo(zd.Node_ID))) Then
                            nZWIFNode = NetInfo(zd.Node_ID)
                        Else
                            nZWIFNode = NetInfo.gZWave.ZWMain.CTRL_Node
                        End If

                        Dim bZWIFAss As Boolean = False

                        If (AssInterfaces.Contains(nZWIFNode)) Then
                            bZWIFAss = True
                        End If

                        ' Four outcomes follow. Without the main interface, there is one orange
                        ' warning, plus a second one if other interfaces are present. With the
                        ' main interface and others, the redundant-traffic warning is given. With
                        ' the main interface alone, nothing is written. Example: AssInterfaces {1,
                        ' 2} with main interface 1 gives only the "more than one Z-Wave interface"
                        ' warning.
                        If (bZWIFAss = False) Then
                            WriteTerm(AddNBSP(6) & "Node supports associations but is not associated with its main interface - if the node supports instant status notification, it may not be set up properly.", sb, "#D58000")
                            If (AssInterfaces.Count > 1) Then
                                WriteTerm(AddNBSP(6) & "This node is associated with Z-Wave interfaces in the system which are not its primary interface, which may cause redundant and unnecessary Z-Wave traffic.", sb, "#D58000")
                            End If
                        Else
                            If (AssInterfaces.Count > 1) Then
                                WriteTerm(AddNBSP(6) & "This node is associated with more than one Z-Wave interface in the system, which may cause redundant and unnecessary Z-Wave traffic.", sb, "#D58000")
                            End If
                        End If
                    End If
                End If
            End If

            'Load any other useful configuration information into the audit report

            'Scene Controller configuration report
            If (zd.ZWRoot.CheckClass(cctypes.COMMAND_CLASS_SCENE_CONTROLLER_CONF)) Then
                WriteTerm("This node is a Scene Controller - Scene configuration information is as follows:", sb)
                Try
                    NetInfo.gZWave.LoadSceneControllerInfo_ForAudit(zd, sb, False)
                    WriteTerm(" ", sb)
                Catch ex As Exception
                    WriteTerm("Exception getting scene controller information for " & DeviceName(zd) & ": " & ex.Message, sb, "#FF0000")
                End Try
            End If

            'Finished!
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<b>" & vbCrLf)
            sb.Append("Finished!")
            sb.Append("</b>" & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)

            'This is the end of the audit process for now

        Catch ex As Exception
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append(HTML_StartFont("#FF0000")) 'Start red font
            sb.Append("Error, exception creating Z-Wave network audit - cannot continue: ()=" & ex.Message)
            LogError("Exception creating Z-Wave network audit - cannot continue: ()=" & ex.Message)
            sb.Append("</font>") 'Terminate the font
            sb.Append("<br>" & vbCrLf & vbCrLf)
            sb.Append("<br>" & vbCrLf & vbCrLf)
        End Try

        ' Both the normal path and the exception path return the HTML built so far.
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' This function returns a string of the Multilevel Sensor Type's name for a
    ''' specified sensor type. Type values for sensor readings are defined by the Z-Wave
    ''' specification and can be found in ZW_classcmd.h or in the Z-Wave specification.
    ''' </summary>
    Friend Function Get_Multilevel_Sensor_Type_String(ST As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type) As String

        ' Each listed enum value maps to a fixed display label. Some labels differ from the member
        ' names: Air_Temperature shows "Temperature" and Particulate_Matter_2_5 shows "Particulate
        ' Matter".
        Select Case (ST)
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_X_Axis : Return "Acceleration X-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Y_Axis : Return "Acceleration Y-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Acceleration_Z_Axis : Return "Acceleration Z-Axis"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Flow : Return "Air Flow"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Air_Temperature : Return "Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure : Return "Atmospheric Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Barometric_Pressure : Return "Barometric Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Basic_Metabolic_Rate : Return "Basic Metabolic Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Blood_Pressure : Return "Blood Pressure"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Body_Mass_Index : Return "Body Mass Index"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Bone_Mass : Return "Bone Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Carbon_Monoxide_CO_Level : Return "Carbon Monoxide CO Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.CO2_Level : Return "Carbon Dioxide CO2 Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Current : Return "Current"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Dew_Point : Return "Dew Point"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Direction : Return "Direction"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Distance : Return "Distance"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Conductivity : Return "Electrical Conductivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Electrical_Resistivity : Return "Electrical Resistivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Fat_Mass : Return "Fat Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Formaldehyde_CH2O_Level : Return "Formaldehyde CH2O Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.General_Purpose : Return "General Purpose"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Heart_Rate : Return "Heart Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Loudness : Return "Loudness"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Luminance : Return "Luminance"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Methane_Density_CH4 : Return "Methane Density CH4"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Moisture : Return "Moisture"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Muscle_Mass : Return "Muscle Mass"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Particulate_Matter_2_5 : Return "Particulate Matter"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Power : Return "Power"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Radon_Concentration : Return "Radon Concentration"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rain_Rate : Return "Rain Rate"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Relative_Humidity : Return "Relative Humidity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Rotation : Return "Rotation"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Intensity : Return "Seismic Intensity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Seismic_Magnitude : Return "Seismic Magnitude"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Smoke_Density : Return "Smoke Density"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Humidity : Return "Soil Humidity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Reactivity : Return "Soil Reactivity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Salinity : Return "Soil Salinity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Soil_Temperature : Return "Soil Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Solar_Radiation : Return "Solar Radiation"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tank_Capacity : Return "Tank Capacity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Tide_Level : Return "Tide Level"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Total_Body_Water : Return "Total Body Water"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Ultraviolet : Return "Ultraviolet"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Velocity : Return "Velocity"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Volatile_Organic_Compound : Return "Volatile Organic Compound"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Voltage : Return "Voltage"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Water_Temperature : Return "Water Temperature"
            Case ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type.Weight : Return "Weight"
            ' Any value without a case, such as a sensor type added later to the enum, returns
            ' "Unknown Type" and does not throw.
            Case Else : Return "Unknown Type"
        End Select

    End Function

End Module
End Namespace
