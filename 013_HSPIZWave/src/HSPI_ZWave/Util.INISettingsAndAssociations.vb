' Helpers for the Z-Wave plug-in. They clear and write sections of its INI file through the hs
' host object, get a fresh device reference, turn command class enum names into display text, and
' remove controller-interface nodes from a device's association groups. Associations_Need_Updating
' decides whether cached association data is still fresh. Remove_Wrong_Interface_Node_Associations
' uses that answer to choose between the cached lists and asking the node itself. WriteTerm
' appends HTML lines to a StringBuilder for the detail page. The helpers report failure by
' returning False or -1, or by exiting, rather than letting exceptions escape.
Imports System.Text
Imports Scheduler

Namespace HSPI_ZWave
Partial Module Util

    ''' <summary>
    ''' Returns False for a null or blank section, a missing hs, or any exception from the host. The
    ''' section is passed trimmed, and the file is always Z-Wave.ini.
    ''' </summary>
    Friend Function ClearINISection(ByVal Section As String) As Boolean
        If Section Is Nothing Then Return False
        If String.IsNullOrEmpty(Section.Trim) Then Return False
        If hs Is Nothing Then Return False
        Try
            hs.ClearINISection(Section.Trim, "Z-Wave.ini")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A null or blank Filename falls back to Z-Wave.ini. Success needs the host call not to throw
    ''' and the file, resolved through FixPath, to exist afterwards, so a write that leaves no file
    ''' still returns False.
    ''' </summary>
    Friend Function SaveINISetting(ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal Filename As String = "") As Boolean

        If Filename Is Nothing Then
            Filename = "Z-Wave.ini"
        ElseIf [String].IsNullOrEmpty(Filename.Trim) Then
            Filename = "Z-Wave.ini"
        End If

        ' When the file is absent, the Config folder under gExePath is created before the first
        ' write. Errors here are swallowed, so the later checks decide the result.
        Try
            If Not System.IO.File.Exists(FixPath(Filename)) Then
                If Not System.IO.Directory.Exists(FixPath(gExePath & "\Config")) Then
                    System.IO.Directory.CreateDirectory(FixPath(gExePath & "\Config"))
                End If
            End If
        Catch ex As Exception
        End Try

        If Section Is Nothing Then Return False
        If Key Is Nothing Then Return False
        If String.IsNullOrEmpty(Section.Trim) Then Return False
        If String.IsNullOrEmpty(Key.Trim) Then Return False

        ' Unlike a null section or key, a null value is not rejected; it is stored as an empty
        ' string.
        If Value Is Nothing Then Value = ""

        If hs Is Nothing Then Return False

        Try
            hs.SaveINISetting(Section, Key, Value, Filename)
        Catch ex As Exception
            Return False
        End Try

        If Not System.IO.File.Exists(FixPath(Filename)) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Asks the host for a new reference up to 100 times. A reference that DM already reports as an
    ''' existing device is deleted and the loop tries again, so only a reference with no existing
    ''' device is returned. It returns -1 for a blank name, a missing hs, an exception, or 100
    ''' collisions in a row.
    ''' </summary>
    Friend Function CreateHomeSeerDevice(ByVal [Name] As String) As Integer
        If [Name] Is Nothing Then Return -1
        If String.IsNullOrEmpty([Name].Trim) Then Return -1

        Dim dv As Integer = 0
        Dim Tries As Integer = 0
        Do
            Tries = Tries + 1
            If hs Is Nothing Then Return -1
            Try
                dv = hs.NewDeviceRef([Name])
                If DM.Device_Exists(dv) Then
                    Try
                        hs.DeleteDevice(dv)
                    Catch ex As Exception
                    End Try
                Else
                    Return dv
                End If
            Catch ex As Exception
                Return -1
            End Try
        Loop While Tries < 100
        Return -1
    End Function


    Friend Function CleanZWCommandClass(ByVal ZWCC As Zensys.ZWave.CommandClasses.Types) As String
        'COMMAND_CLASS_THERMOSTAT_MODE_V2
        Dim txt As String = ""
        ' Returns "Unknown" for enum names without COMMAND_CLASS. Example:
        ' COMMAND_CLASS_THERMOSTAT_MODE_V2 becomes MODE_V2, then MODE, then "Mode".
        If ZWCC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION OrElse ZWCC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NOTIFICATION Then
            txt = "COMMAND_CLASS_NOTIFICATION"
        Else
            txt = ZWCC.ToString()
        End If
        If Not txt.Contains("COMMAND_CLASS") Then Return "Unknown"
        ' The thermostat prefix must be stripped before the general prefix; in the other order the
        ' text would keep "THERMOSTAT_".
        txt = Replace(txt, "COMMAND_CLASS_THERMOSTAT_", "")
        txt = Replace(txt, "COMMAND_CLASS_", "")
        txt = Replace(txt, "SCENE_CONTROLLER_CONF", "SCENE_CONTROLLER")
        ' Strips one-digit version suffixes, so SWITCH_MULTILEVEL_V3 becomes "Switch Multilevel"
        ' after underscores turn into spaces and proper casing.
        If txt.Contains("_V") Then
            txt = Replace(txt, "_V1", "")
            txt = Replace(txt, "_V2", "")
            txt = Replace(txt, "_V3", "")
            txt = Replace(txt, "_V4", "")
            txt = Replace(txt, "_V5", "")
            txt = Replace(txt, "_V6", "")
            txt = Replace(txt, "_V7", "")
            txt = Replace(txt, "_V8", "")
            txt = Replace(txt, "_V9", "")
        End If

        txt = Replace(txt, "_", " ")
        txt = StrConv(txt, VbStrConv.ProperCase)
        Return txt
    End Function


    ''' <summary>
    ''' Always checks the parent (root) device's data. A null or missing device or data counts as
    ''' needing an update (True). It returns False only when the root supports neither association
    ''' class, or when the group is known, group limits were received, and the lists changed less
    ''' than 20 minutes ago.
    ''' </summary>
    Friend Function Associations_Need_Updating(ByRef zdx As clsZWaveDevice, ByVal Group As Byte) As Boolean
        If zdx Is Nothing Then Return True
        Dim zd As clsZWaveDevice = Nothing
        If zdx.PARENT Then
            zd = zdx
        Else
            zd = zdx.GetParent
        End If
        If zd Is Nothing Then Return True
        If zd.ZWData Is Nothing Then Return True
        ' A device that supports neither Association nor Multi Channel Association never needs its
        ' associations refreshed.
        If Not (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Or zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION)) Then Return False
        If zd.ZWRoot.Associations Is Nothing Then Return True
        If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 0 Then Return True
        If Not zd.ZWRoot.Got_Assoc_Group_Limits Then Return True
        If Not zd.ZWRoot.Associations.AssGroupList.Contains(Group) Then Return True
        If zd.ZWRoot.Associations.Last_Modified = Nothing OrElse (zd.ZWRoot.Associations.Last_Modified = Date.MinValue) Then Return True
        ' For example, a change 25 minutes ago gives 25 >= 20.0000001, so True; a change exactly
        ' 20 minutes ago gives False.
        If Now.Subtract(zd.ZWRoot.Associations.Last_Modified).TotalMinutes >= 20.0000001 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Gathers every controller-interface node listed in any association group. It keeps the
    ''' controller node this device is meant to report to, then removes the rest from every group
    ''' that holds them. Any exception is logged, not thrown.
    ''' </summary>
    Friend Sub Remove_Wrong_Interface_Node_Associations(ByRef zd As clsZWaveDevice)
        Try
            If zd Is Nothing Then Exit Sub
            If zd.API() Is Nothing Then Exit Sub
            If zd.API.MyNetwork Is Nothing Then Exit Sub
            If zd.API.MyNetwork.gZWave Is Nothing Then Exit Sub
            Dim zdEP As clsZWaveDevice = Nothing
            If zd.PARENT Then
                zdEP = zd
            Else
                zdEP = zd.GetParent
            End If
            If zdEP Is Nothing Then Exit Sub
            If Not zdEP.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) AndAlso Not zdEP.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then Exit Sub
            Dim lst As New List(Of Class_NoObfuscation.AssNodeEnd)
            Dim ane As New Class_NoObfuscation.AssNodeEnd
            ' If the group count is not known yet, it is asked for through
            ' XDS_Get_Assoc_Groups_Count before the groups are walked.
            If zdEP.ZWRoot.Associations.Num_Ass_Groups_Reported < 1 Then
                zdEP.ZWRoot.Associations.Num_Ass_Groups_Reported = zdEP.API.App.XDS_Get_Assoc_Groups_Count(zdEP, False)
            End If
            Dim GotAls As Boolean = False
            ' GotAls is True only when every listed group is still fresh. In that case all groups
            ' are read from the cache; otherwise each group is fetched from the node with
            ' ASSOCIATION_ASSOCIATIONS_GET.
            If zdEP.ZWRoot.Associations.Num_Ass_Groups_Reported > 0 Then
                Dim NumG As Integer = zdEP.ZWRoot.Associations.AssGroupList().Length
                Dim NumO As Integer = 0
                For Each xG As Byte In zdEP.ZWRoot.Associations.AssGroupList()
                    If Not Associations_Need_Updating(zdEP, xG) Then NumO += 1
                Next
                If NumO = NumG Then GotAls = True
            End If

            For Each GP As Byte In zdEP.ZWRoot.Associations.AssGroupList()
                Dim Ret As ZW_ConstantsEnums.Get_Associations_Return = Nothing
                If GotAls Then
                    Ret.Success = True
                    Ret.GroupID = GP
                    Ret.MaxNodes = zdEP.ZWRoot.Associations.Item(GP).MaxThisGroup
                    Ret.NodeList = zdEP.ZWRoot.Associations.Item(GP).Associations.ToArray
                Else
                    Ret = zdEP.API.App.ASSOCIATION_ASSOCIATIONS_GET(zdEP, GP, zdEP.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION))
                End If
                If Ret.Success AndAlso (Ret.NodeList IsNot Nothing) AndAlso (Ret.NodeList.Length > 0) Then
                    For ix = 0 To Ret.NodeList.Length - 1
                        ane = Ret.NodeList(ix)
                        If ValidNode(ane.Node) AndAlso zdEP.API().gZWave.IsControllerInterface(ane.Node) Then
                            Dim ane2 As New Class_NoObfuscation.AssNodeEnd
                            ane2.Node = ane.Node
                            ' The entry takes this device's instance as its endpoint, so the
                            ' Contains checks below only match stored associations with that same
                            ' node and endpoint.
                            If zd.ZWData.CommandClass_Instance > 0 Then ane2.Endpoint = CByte(zd.ZWData.CommandClass_Instance)
                            If Not lst.Contains(ane2) Then lst.Add(ane2)
                        End If
                    Next
                End If
            Next
            If lst.Count > 0 AndAlso (zdEP.ZWRoot IsNot Nothing) Then
                Dim db As Byte
                ' The network table entry for this node, if it is a valid node, is the controller
                ' the device should keep; otherwise the main controller node is kept. That entry
                ' is taken off the removal list.
                If ValidNode(zd.API.MyNetwork()(zdEP.Node_ID)) Then
                    db = zd.API.MyNetwork()(zdEP.Node_ID)
                Else
                    db = zd.API.gZWave.ZWMain.CTRL_Node
                End If
                ane = New Class_NoObfuscation.AssNodeEnd
                ane.Node = db
                If zd.ZWData.CommandClass_Instance > 0 Then ane.Endpoint = CByte(zd.ZWData.CommandClass_Instance)
                If lst.Contains(ane) Then
                    lst.Remove(ane)
                End If
            End If
            ' If no unwanted controller nodes remain, nothing is sent to the device.
            If lst.Count < 1 Then Exit Sub
            If (zdEP.ZWRoot.Associations.Num_Ass_Groups_Reported > 0) AndAlso (zdEP.ZWRoot.Associations.AssGroupList IsNot Nothing) Then
                For Each GP As Byte In zdEP.ZWRoot.Associations.AssGroupList
                    If (zdEP.ZWRoot.Associations.AssGroup_GetAssociationCount(GP) > 0) Then
                        For Each xa As Class_NoObfuscation.AssNodeEnd In zdEP.ZWRoot.Associations.AssGroup_GetAssociations(GP)
                            If lst.Contains(xa) Then
                                ' An endpoint device on a node with Multi Channel Association gets
                                ' a multi-channel remove that carries the endpoint. Any other
                                ' device gets a plain association remove with only the node id.
                                If zd.ZWData.CommandClass_Instance > 0 AndAlso zdEP.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) Then
                                    LogWarning("Removing Z-Wave controller node " & xa.Node.ToString & " from association group " & GP.ToString & " for " & DeviceName(zd))
                                    Dim cane(0) As Class_NoObfuscation.AssNodeEnd
                                    cane(0).Node = xa.Node
                                    cane(0).Endpoint = CByte(zd.ZWData.CommandClass_Instance)
                                    Call zdEP.API.App.MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(zdEP, GP, cane, "")
                                Else
                                    LogWarning("Removing Z-Wave controller node " & xa.Node.ToString & " from association group " & GP.ToString & " for " & DeviceName(zd))
                                    Dim ca(0) As Byte
                                    ca(0) = xa.Node
                                    Call zdEP.API.App.ASSOCIATION_ASSOCIATION_REMOVE(zdEP, GP, ca, "")
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            LogError("Error - exception in Remove Wrong Interface Node: " & ex.Message)
        End Try

    End Sub

    ' Writes to terminal for detail page.  Text must always end with '<br>' or the web pages messes up.
    Private Sub WriteTerm(ByVal Text As String, ByRef BUP As StringBuilder, Optional ByVal Color As String = "", Optional ByVal NoNewLine As Boolean = False)
        If BUP Is Nothing Then Exit Sub
        If Color Is Nothing Then Color = ""
        If Text Is Nothing Then Text = ""
        ' Leading spaces are replaced by the same number of non-breaking spaces, because HTML
        ' collapses ordinary ones. For example, "  x" becomes AddNBSP(2) followed by "x".
        If Not Text.TrimStart.Length = Text.Length Then
            Dim xi As Integer = 0
            xi = Text.Length - Text.TrimStart.Length
            If xi > 0 Then
                BUP.Append(AddNBSP(CShort(xi)))
                Text = Text.TrimStart
            End If
        End If
        If Not String.IsNullOrEmpty(Color.Trim) Then
            BUP.Append(HTML_StartFont(Color))
            BUP.Append(Text)
            BUP.Append("</font>")
        Else
            BUP.Append(Text)
        End If
        ' With NoNewLine set, no <br> is written, so the caller must end the line itself later.
        If Not NoNewLine Then BUP.Append("<br>" & vbCrLf)
    End Sub

End Module
End Namespace
