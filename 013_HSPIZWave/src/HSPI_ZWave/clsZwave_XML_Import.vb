' Walks the pending node list colDevicesCreate and fills in further details for each entry from
' the Z-Wave network: supported and controlled command classes, manufacturer, version, Z-Wave Plus
' data, names and associations. The main loop, Devices_05_XDS_AdditionalDetails, handles the class
' logging, patches the class list for a few specific devices, and calls the Version and Z-Wave
' Plus helpers. Every helper takes an index into colDevicesCreate. It reads that entry, changes it
' and writes it back, so a caller must re-read the entry after each helper and check StopCreate
' and NotListening again. Progress is shared through the ByRef ControllerFunction: Abort is
' checked between stages and OperationTime is reset to the current time at each stage.
' SyncType.Full forces queries that are otherwise skipped when the data is already present.
Imports Scheduler
Imports HSPI_ZWave.Class_NoObfuscation
Imports HSPI_ZWave.ZW_ConstantsEnums

Imports HomeSeerAPI
Imports Zensys.ZWave.CommandClasses
Imports System.Web
Imports System.Xml
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class clsZwave

    ''' <summary>
    ''' Runs the detail stages over every queued entry in order. Sleeping devices that were already
    ''' found and have the Wake Up class get a wake-up sync queued. Already-found entries are
    ''' skipped unless the scan is Full. Entries that stop listening or are marked StopCreate drop
    ''' out at whichever stage notices. A user abort, or any exception inside a node, ends the loop
    ''' for all remaining nodes.
    ''' </summary>
    Friend Sub Devices_05_XDS_AdditionalDetails(ByVal NoQueue As Boolean, ByVal SyncScanType As SyncType, ByRef Res As ControllerFunction)
        'adds in any additional notes for something what we already added and checked

        'Add values to things we already added
        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub

        Dim clsDev As clsDevicesInfo = Nothing

        Const SubName As String = "Devices_05_AdditionalDetails"
        Util.LogDebug(SubName, Nothing, "")

        Dim iBtn As Integer

        ' Indexes by position rather than For Each, so helpers that take iBtn update the same slot
        ' that this loop reads back.
        For iBtn = 0 To colDevicesCreate.Count - 1

            ' A failed lookup is treated like a missing entry, and that index is skipped.
            Try
                clsDev = colDevicesCreate.Item(iBtn)
            Catch ex As Exception
                clsDev = Nothing
            End Try

            If clsDev Is Nothing Then
                Continue For
            End If

            ' This runs before the Found/Full filter below, so a found sleeping device with Wake
            ' Up gets its sync queued on every scan type. The check reads FoundDevice.ZWRoot, not
            ' the entry's own root.
            If clsDev.NotListening = True AndAlso clsDev.Found = True AndAlso clsDev.FoundDevice IsNot Nothing Then
                If clsDev.FoundDevice.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP) = True Then
                    Devices_80_QueueWakeUpSync(clsDev.FoundDevice)
                End If
            End If

            ' For example, Found=True with SyncScanType=Full falls through and is processed again,
            ' while Found=True with any other scan type stops here.
            If clsDev.Found = True And SyncScanType <> SyncType.Full Then Continue For

            If clsDev.NotListening = True Then Continue For
            If clsDev.StopCreate = True Then Continue For

            Try
                ' Abort is honoured at the start of each node and again between the slower stages.
                ' Exit For abandons all later nodes, not just this one.
                If Res IsNot Nothing Then
                    If Res.Abort = True Then
                        Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                End If
                If Res IsNot Nothing Then
                    If Res.Abort = False Then
                        ' Refreshing OperationTime marks the latest progress. The association
                        ' helper logs minutes elapsed since this value.
                        Res.OperationTime = DateTime.Now
                    End If
                End If
                Dim AllDone As Boolean = False
                Dim ClassesLoaded As Boolean = False

                ' With no network object, ClassesLoaded stays False and the node goes through the
                ' retry path below.
                If MyNetwork() IsNot Nothing Then
                    ClassesLoaded = MyNetwork.Classes_Present(clsDev.Node_ID)
                End If

                Dim StrOut As String

                ' Retry path: re-read the entry, and if the controller does not list the node as a
                ' listener, flag it NotListening, queue a wake-up sync and store it back instead
                ' of failing it.
                If ClassesLoaded = False Then
                    'let's debug this node.
                    Try
                        clsDev = colDevicesCreate.Item(iBtn)
                    Catch ex2 As Exception
                        clsDev = Nothing
                    End Try

                    If clsDev Is Nothing Then
                        Continue For
                    End If


                    If clsDev.StopCreate = True Then Continue For

                    ' Only here is NotListening set from IsListener. Entries that do load classes
                    ' keep whatever NotListening value they already had.
                    If IsListener(clsDev.Node_ID) = False Then
                        clsDev.NotListening = True
                    End If

                    If clsDev.NotListening = True Then
                        If clsDev.FoundDevice IsNot Nothing Then
                            Devices_80_QueueWakeUpSync(clsDev.FoundDevice)
                        End If

                        Try
                            ' The write-back failure is ignored. Because clsDev is an object
                            ' reference, the flag set above may already be visible through the
                            ' list.
                            colDevicesCreate.Item(iBtn) = clsDev
                        Catch ex As Exception
                        End Try

                        Continue For
                    End If
                    'Try to get information about this node again.
                    ClassesLoaded = If(MyNetwork() Is Nothing, False, MyNetwork.Classes_Present(clsDev.Node_ID))
                End If

                ' Still no class data: StopCreate is set and stored, so every later check and
                ' helper skips this node.
                If ClassesLoaded = False Then
                    'Bad node or we already did this node and FAILED.
                    Util.LogError("Cannot get additional details about node " & clsDev.Node_ID.ToString & " as there is no node information available.", Res, "")
                    clsDev.StopCreate = True
                    colDevicesCreate.Item(iBtn) = clsDev
                    Continue For
                End If

                ' Each of the four blocks below builds a comma-separated list with the
                ' COMMAND_CLASS_ prefix stripped. For example, BASIC and SWITCH_BINARY entries
                ' give "BASIC, SWITCH_BINARY". A null or empty array logs nothing.
                StrOut = ""

                If MyNetwork() IsNot Nothing Then
                    Dim clsTest As Zensys.ZWave.CommandClasses.Types() = MyNetwork.Classes_Supported(clsDev.Node_ID)
                    If clsTest IsNot Nothing Then
                        If clsTest.Length > 0 Then
                            StrOut = ""


                            For iClass As Integer = 0 To clsTest.Length - 1
                                ' The first name starts the string and later names are appended
                                ' after ", ". This avoids a leading separator.
                                If StrOut.Trim = "" Then
                                    StrOut = clsTest(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                Else
                                    StrOut &= ", " & clsTest(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                End If
                            Next

                            Util.LogInfo("Node: " & clsDev.Node_ID.ToString & " Supports Class(es): " & StrOut, Res, "")
                        End If
                    End If

                    ' The secure, controlled and controlled-secure arrays are fetched again from
                    ' MyNetwork on every access, not cached in a local as the supported list is.
                    If MyNetwork.Classes_Supported_Secure(clsDev.Node_ID) IsNot Nothing Then
                        If MyNetwork.Classes_Supported_Secure(clsDev.Node_ID).Length > 0 Then
                            StrOut = ""


                            For iClass As Integer = 0 To MyNetwork.Classes_Supported_Secure(clsDev.Node_ID).Length - 1
                                If StrOut.Trim = "" Then
                                    StrOut = MyNetwork.Classes_Supported_Secure(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                Else
                                    StrOut &= ", " & MyNetwork.Classes_Supported_Secure(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                End If
                            Next

                            Util.LogInfo("Node: " & clsDev.Node_ID.ToString & " Supports Secure Class(es): " & StrOut, Res, "")
                        End If
                    End If

                    If MyNetwork.Classes_Controlled(clsDev.Node_ID) IsNot Nothing Then
                        If MyNetwork.Classes_Controlled(clsDev.Node_ID).Length > 0 Then
                            StrOut = ""


                            For iClass As Integer = 0 To MyNetwork.Classes_Controlled(clsDev.Node_ID).Length - 1

                                If StrOut.Trim = "" Then
                                    StrOut = MyNetwork.Classes_Controlled(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                Else
                                    StrOut &= ", " & MyNetwork.Classes_Controlled(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                End If
                            Next

                            Util.LogInfo("Node: " & clsDev.Node_ID.ToString & " Controls Class(es): " & StrOut, Res, "")
                        End If
                    End If


                    If MyNetwork.Classes_Controlled_Secure(clsDev.Node_ID) IsNot Nothing Then
                        If MyNetwork.Classes_Controlled_Secure(clsDev.Node_ID).Length > 0 Then
                            StrOut = ""


                            For iClass As Integer = 0 To MyNetwork.Classes_Controlled_Secure(clsDev.Node_ID).Length - 1

                                If StrOut.Trim = "" Then
                                    StrOut = MyNetwork.Classes_Controlled_Secure(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                Else
                                    StrOut &= ", " & MyNetwork.Classes_Controlled_Secure(clsDev.Node_ID)(iClass).ToString.Replace("COMMAND_CLASS_", "")
                                End If
                            Next

                            Util.LogInfo("Node: " & clsDev.Node_ID.ToString & " Controls Secure Class(es): " & StrOut, Res, "")
                        End If
                    End If
                End If

                If clsDev.ZWRoot.BasicType = 1 And clsDev.ZWRoot.GenericType = 1 Then
                    'generic controller
                    If ClassesLoaded = False Then
                        'Did our node information request go unanswered by the Generic Controller?
                        Util.LogDebug("Node " & clsDev.Node_ID.ToString & " did not respond to NODE_INFO request and it is a Generic Controller - ending LoadNodeDetails.", Nothing, "")
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " is a Generic Controller and is not listening - details cannot be loaded for this node.", Res, "")
                        clsDev.NotListening = True
                        colDevicesCreate.Item(iBtn) = clsDev
                        Continue For
                    End If
                End If

                ' Re-read after logging so the checks below use the stored entry and its current
                ' flags.
                Try
                    clsDev = colDevicesCreate.Item(iBtn)
                Catch ex As Exception
                    clsDev = Nothing
                End Try

                If clsDev Is Nothing Then
                    Continue For
                End If

                If clsDev.NotListening = True Then Continue For
                If clsDev.StopCreate = True Then Continue For

                ' Manufacturer details are fetched only when the device has the class and
                ' Manufacturer_ID is below 1, meaning it has not been filled in yet. The helper
                ' updates the slot at iBtn, so the entry is read again straight after it.
                If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC) = True Then
                    If clsDev.Manufacturer_ID < 1 Then
                        'device not queried yet
                        Devices_03_XDS_Manufacturer_Util(iBtn, NoQueue, SyncScanType, Res)
                        Try
                            clsDev = colDevicesCreate.Item(iBtn)
                        Catch ex As Exception
                            clsDev = Nothing
                        End Try

                        If clsDev Is Nothing Then
                            Continue For
                        End If

                        If clsDev.StopCreate = True Then Continue For

                        If clsDev.NotListening = True Then Continue For
                    End If
                End If


                If Res IsNot Nothing Then
                    If Res.Abort = True Then
                        Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                End If
                If Res IsNot Nothing Then
                    If Res.Abort = False Then
                        Res.OperationTime = DateTime.Now
                    End If
                End If

                ' The manufacturer, product type and product ID must all match (0x10F, 0x301,
                ' 0x1001). When they do and the network does not list multilevel switch, that
                ' class is appended to the node's supported list and the network is saved. Any
                ' exception in this patch is swallowed, so processing of the node goes on.
                Try
                    If clsDev.Manufacturer_ID = &H10F And clsDev.Manufacturer_Prod_Type = &H301 And clsDev.Manufacturer_Prod_ID = &H1001 Then 'Fortrezz Siren
                        'this siren does not report multilevel switch, but it should.
                        'fortress hack for Fortrezz siren
                        If MyNetwork() IsNot Nothing Then
                            If MyNetwork.NodeSupportsClass(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) = False Then
                                If MyNetwork.Classes_Supported(clsDev.Node_ID) IsNot Nothing Then
                                    ' The existing class array is copied byte by byte into a list,
                                    ' because the array is fixed length. The new class is appended
                                    ' and the result assigned back. NodeSupportsClass guards the
                                    ' append, so repeat scans do not add duplicates.
                                    Dim al As New List(Of Byte)
                                    For i = 0 To MyNetwork.Classes_Supported(clsDev.Node_ID).Length - 1
                                        al.Add(CType(MyNetwork.Classes_Supported(clsDev.Node_ID)(i), Byte))
                                    Next
                                    al.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL))
                                    MyNetwork.Classes_Supported(clsDev.Node_ID) = al.ToArray
                                    ' Saves the changed network through DoDBConfigItem so the
                                    ' added class is kept beyond this scan.
                                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try

                Try
                    ' Same append-and-save pattern as above, adding Scene Activation to nodes that
                    ' IsFibaroDimmer2 accepts.
                    If IsFibaroDimmer2(clsDev) = True Then
                        'Fibaro sceen hack for Fibaro Dimmer 2
                        If MyNetwork() IsNot Nothing Then
                            If MyNetwork.NodeSupportsClass(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION) = False Then
                                If MyNetwork.Classes_Supported(clsDev.Node_ID) IsNot Nothing Then
                                    Dim al As New List(Of Byte)
                                    For i = 0 To MyNetwork.Classes_Supported(clsDev.Node_ID).Length - 1
                                        al.Add(CType(MyNetwork.Classes_Supported(clsDev.Node_ID)(i), Byte))
                                    Next
                                    al.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION))
                                    MyNetwork.Classes_Supported(clsDev.Node_ID) = al.ToArray
                                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                                End If
                            End If
                        End If


                    End If
                Catch ex As Exception

                End Try

                '16/11/2014 For some reason Cooper (All) re-writes all the Group Numbers every time you turn on.
                Try
                    ' Applies to manufacturer 26 or 121 with generic type 18. Switch All is added
                    ' only when neither the entry's CheckClass nor the network's class list
                    ' reports it. A failure here is logged at debug level only.
                    If clsDev.Manufacturer_ID = 26 Or clsDev.Manufacturer_ID = 121 Then
                        If clsDev.ZWRoot IsNot Nothing Then
                            If clsDev.ZWRoot.GenericType = 18 Then  'only applies to Switches
                                If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) = False Then
                                    If MyNetwork() IsNot Nothing Then
                                        If MyNetwork.NodeSupportsClass(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) = False Then
                                            If MyNetwork.Classes_Supported(clsDev.Node_ID) IsNot Nothing Then
                                                Dim al As New List(Of Byte)
                                                For i = 0 To MyNetwork.Classes_Supported(clsDev.Node_ID).Length - 1
                                                    al.Add(CType(MyNetwork.Classes_Supported(clsDev.Node_ID)(i), Byte))
                                                Next
                                                al.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL))
                                                MyNetwork.Classes_Supported(clsDev.Node_ID) = al.ToArray
                                                DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Util.LogDebug("Exception making the Cooper (ALL) change: " & ex.Message, Nothing, "")
                End Try

                ' Version stage. Manufacturer 29 gets a 250 ms pause first. A stored version of 0
                ' is first filled from the found device's root, and a query is sent only if it is
                ' still 0 or the scan is Full.
                If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) = True Then
                    'Check Version info
                    'Device might not have the class and if it doesn't don't try and query it.
                    If clsDev.Manufacturer_ID = 29 Then DoWait(250)

                    If clsDev.Node_Version_Info._ZWave = 0 AndAlso clsDev.FoundDevice IsNot Nothing Then
                        clsDev.Node_Version_Info.CopyFrom(clsDev.FoundDevice.ZWRoot.Node_Version_Info)
                    End If

                    ' For example, _ZWave=0 on a Quick scan queries the node, and a non-zero value
                    ' on a Full scan still queries it again. The helper returning False only logs
                    ' a warning, and the node carries on.
                    If clsDev.Node_Version_Info._ZWave = 0 Or SyncScanType = SyncType.Full Then
                        If Devices_05_XDS_AdditionalDetails_Util_Version(iBtn, Res, SyncScanType, NoQueue) = False Then
                            Util.LogWarning("Node " & clsDev.Node_ID.ToString & " supports version information but version information could not be retrieved.", Res, "")
                        End If

                        Try
                            clsDev = colDevicesCreate.Item(iBtn)
                        Catch ex As Exception
                            clsDev = Nothing
                        End Try

                        If clsDev Is Nothing Then
                            Continue For
                        End If

                        If clsDev.StopCreate = True Then Continue For

                        If clsDev.NotListening = True Then Continue For
                    End If

                    ' The version string is logged only when a non-zero Z-Wave version ended up on
                    ' the entry, whether copied or queried.
                    If clsDev.Node_Version_Info._ZWave <> 0 Then
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " is Z-Wave version: " & clsDev.Node_Version_Info.ToVersionString, Res, "")
                    End If
                End If

                If Res IsNot Nothing Then
                    If Res.Abort = True Then
                        Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                End If
                If Res IsNot Nothing Then
                    If Res.Abort = False Then
                        Res.OperationTime = DateTime.Now
                    End If
                End If

                '11/1/2013
                'Everspring says they support Configuration, but only at runtime, not with an actual config class in the device class compile, this makes the app WAY easier to code as we can just
                'initialise all the settings in the device class.
                'most (not all) Everspring dimmers have a dim time setting,  if we assume this exists in all of the dimmers, they cannot say NODE_INFO supports it, but it will still reply to the command if
                'you ping it.
                If IsEverSpringSP103(clsDev) = True Then
                    If MyNetwork() IsNot Nothing Then
                        If MyNetwork.NodeSupportsClass(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ALARM) = False Then
                            If MyNetwork.Classes_Supported(clsDev.Node_ID) IsNot Nothing Then
                                Dim al As New List(Of Byte)
                                For i = 0 To MyNetwork.Classes_Supported(clsDev.Node_ID).Length - 1
                                    al.Add(CType(MyNetwork.Classes_Supported(clsDev.Node_ID)(i), Byte))
                                Next
                                al.Add(Convert.ToByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ALARM))
                                MyNetwork.Classes_Supported(clsDev.Node_ID) = al.ToArray
                                DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)
                            End If
                        End If
                    End If
                End If


                If Res IsNot Nothing Then
                    If Res.Abort = True Then
                        Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                End If
                If Res IsNot Nothing Then
                    If Res.Abort = False Then
                        Res.OperationTime = DateTime.Now
                    End If
                End If

                'Z-Wave Plus!
                'Resources:
                'Library\RealDoc\Handbooks\ZW_library.pdf  page 31
                'Library\Release\ZWPlus_RF_Library_Release_v1.05.00.27-2013-20-02-\ZWPlus_RF_Library_Release_v1.05.00.27-2013-20-02\docs\Startup Guide.pdf page 31
                'Library\Release\ZW0301_Node_Applications_Sept27_2013(1.1)\ZW0301_Node_Applications_Sept27_2013(1.1)\PC_Controller\docs\SerialAPIExtensions.pdf
                'Library\Release\ZW0301_Node_Applications_Sept27_2013(1.1)\ZW0301_Node_Applications_Sept27_2013(1.1)\PC_Controller\docs\ZW_classcmd.pdf


                If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ZWAVE_PLUS_INFO) = True Then
                    'Device supports Z-Wave Plus (this is actually determined in ZWaveDotNet v1 libraries and the comment bit parsed.)
                    Util.LogInfo("Node " & clsDev.Node_ID.ToString & " is a Z-Wave Plus node.  Retrieving ZWPlus Info...", Res, "")
                    ' A failed Z-Wave Plus query is only logged. The abort check after it still
                    ' applies, and the later re-read picks up whatever the helper stored.
                    If Devices_05_XDS_AdditionalDetails_Util_ZWavePlus(iBtn, Res, SyncScanType, NoQueue) = False Then
                        Util.LogWarning("Node " & clsDev.Node_ID.ToString & " supports Z-Wave Plus but Z-Wave Plus Information could not be retrieved.", Res, "")
                    End If

                    If Res IsNot Nothing Then
                        If Res.Abort = True Then
                            Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                            Exit For
                        End If
                    End If
                    If Res IsNot Nothing Then
                        If Res.Abort = False Then
                            Res.OperationTime = DateTime.Now
                        End If
                    End If

                End If


                ' Final re-read and flag check before the entry is written back at the end of this
                ' node's pass.
                Try
                    clsDev = colDevicesCreate.Item(iBtn)
                Catch ex As Exception
                    clsDev = Nothing
                End Try

                If clsDev Is Nothing Then
                    Continue For
                End If

                If clsDev.StopCreate = True Then Continue For

                If clsDev.NotListening = True Then Continue For

                If Res IsNot Nothing Then
                    If Res.Abort = True Then
                        Util.LogWarning("Get Node Details was aborted early by the user.", Res, "")
                        Exit For
                    End If
                End If
                If Res IsNot Nothing Then
                    If Res.Abort = False Then
                        Res.OperationTime = DateTime.Now
                    End If
                End If
                ' Stores the entry back at its index so later stages and callers see what this
                ' pass changed.
                colDevicesCreate.Item(iBtn) = clsDev
            Catch ex As Exception
                ' Any unhandled exception for one node logs and ends the whole loop, so later
                ' nodes in the list get no details this run.
                Util.LogError("Exception getting additional details (" & Erl().ToString & ") for node " & clsDev.Node_ID.ToString & ": " & ex.Message, Res, "")
                Exit For
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fetches association data for the entry at CDIndex. It returns False for a missing,
    ''' non-listening or StopCreate entry, when the all-associations query fails, or on an
    ''' exception. Otherwise it returns True, including for devices without any association class.
    ''' Priority is passed through to the group-count query.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_Association(ByVal CDIndex As Integer, ByVal SyncScanType As SyncType, ByRef Res As ControllerFunction, Optional ByVal Priority As Boolean = False) As Boolean
        Dim clsDev As clsDevicesInfo = Nothing

        Const SubName As String = "Devices_05_AdditionalDetails_Util_Association"
        Util.LogDebug(SubName, Nothing, "")

        Try
            Try
                clsDev = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                clsDev = Nothing
            End Try

            If clsDev Is Nothing Then Return False

            If clsDev.NotListening = True Then Return False
            If clsDev.StopCreate = True Then Return False

            Dim objZW As ZWaveAPI = Nothing

            Util.LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Checking Node " & clsDev.Node_ID.ToString, Nothing, "")

            If Res IsNot Nothing Then
                Util.LogDebug("-------> Running For " & DateTime.Now.Subtract(Res.OperationTime).TotalMinutes.ToString & " minutes.", Nothing, "")
            End If

            'get association information

            Dim GetAssoc As Boolean = False

            ' Either plain or multi-channel association support is enough, since Or checks both.
            If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) = True Or clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION) = True Then
                If SyncScanType = SyncType.Full Then
                    GetAssoc = True
                End If

                ' A query is needed when the scan is Full, when the group limits were never
                ' fetched, when there is no association object, or when the group count reported
                ' is below 1.
                If clsDev.Got_Assoc_Group_Limits = False Then
                    GetAssoc = True
                End If
                If clsDev.Associations Is Nothing Then
                    GetAssoc = True
                    ' The association object is created before any query, so the count below
                    ' always has somewhere to be stored.
                    clsDev.Associations = New Class_NoObfuscation.clsAssInformationV3
                Else
                    If clsDev.Associations.Num_Ass_Groups_Reported < 1 Then
                        GetAssoc = True
                    End If
                End If

                If GetAssoc = True Then
                    ' The node interface comes from DM using the node ID and the network's HomeID.
                    ' MyNetwork must not be null here.
                    objZW = DM.GetNodeIF(clsDev.Node_ID, MyNetwork.HomeID)

                    ' The group count is written into the entry before the fetch. The fetch below
                    ' needs it: it runs only when some groups are reported.
                    clsDev.Associations.Num_Ass_Groups_Reported = objZW.App.XDS_Get_Assoc_Groups_Count(clsDev, Priority)

                    'get all association info
                    Dim GetAllAss As Boolean = False

                    If SyncScanType = SyncType.Full Then
                        GetAllAss = True
                    End If

                    If clsDev.Associations Is Nothing Then
                        GetAllAss = True
                    Else
                        ' For example, 3 groups reported with 0 added triggers the fetch. 0 groups
                        ' reported skips it unless the scan is Full.
                        If clsDev.Associations.Num_Ass_Groups_Reported > 0 And clsDev.Associations.Num_Ass_Groups_Added < 1 Then
                            GetAllAss = True
                        End If
                    End If

                    If GetAllAss = True Then
                        ' The fetch works on the entry by CDIndex. On failure the method returns
                        ' before the write-back below.
                        Dim ReturnValue As Boolean = objZW.App.XDS_Get_All_Associations(CDIndex, True)
                        If ReturnValue = False Then
                            Util.LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning FALSE(1) for " & clsDev.Node_ID.ToString, Nothing, "")
                            Return False
                        End If

                        ' A null group list string is changed to empty so Trim cannot fail, and
                        ' the shorter success message is used in that case.
                        Dim AssGroupString As String = clsDev.Associations.AssGroupListString

                        If AssGroupString Is Nothing Then
                            AssGroupString = ""
                        End If

                        If String.IsNullOrEmpty(AssGroupString.Trim) = True Then
                            Util.LogInfo("All associations for node " & clsDev.Node_ID.ToString & " have been retrieved successfully.", Res, "")
                        Else
                            Util.LogInfo("All associations for node " & clsDev.Node_ID.ToString & " have been retrieved successfully, it supports associations on these groups: " & clsDev.Associations.AssGroupListString & ".", Res, "")
                        End If
                    End If

                End If

                Try
                    ' The write-back runs whether or not a query was made, and a failure here is
                    ' ignored.
                    colDevicesCreate.Item(CDIndex) = clsDev
                Catch ex As Exception
                End Try
            End If

            If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO) = True Then
            End If

            Util.LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning True For " & clsDev.Node_ID.ToString, Nothing, "")
            Return True
        Catch ex As Exception
            ' Every exception path returns False after logging both an error and a debug trace.
            Util.LogError("Exception (" & Erl.ToString & ") getting association information For node " & clsDev.Node_ID.ToString & ": " & ex.Message, Res, "")
            Util.LogDebug("Devices_05_AdditionalDetails_Util_Association ------  Returning FALSE (Exception) for " & clsDev.Node_ID.ToString, Nothing, "")
            Return False
        End Try
    End Function


    Private Sub Devices_09_XDS_ReCreate(ByVal NodeCollection As ArrayList, ByVal NoQueue As Boolean, ByVal SyncScanType As SyncType, ByRef Res As ControllerFunction)
        'i dont think i need 09 any more.  I think it was to reset things like 'added status'
        'but we will remove added status as well when we finish an XML
    End Sub

    ''' <summary>
    ''' Loads the node's name and location when it supports Node Naming. The values from the found
    ''' device's root are copied first, and the node is queried only when the name is blank or the
    ''' scan is Full. Returns False only for a missing entry or an exception. NotListening and
    ''' StopCreate are not checked here.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_NodeNaming(ByVal CDIndex As Integer, ByVal SyncScanType As SyncType, ByRef Res As ControllerFunction, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim clsDev As clsDevicesInfo = Nothing
        Dim objZW As ZWaveAPI = Nothing

        Const SubName As String = "Devices_05_AdditionalDetails_Util_NodeNaming"
        Util.LogDebug(SubName, Nothing, "")

        Try
            Try
                clsDev = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                clsDev = Nothing
            End Try

            If clsDev Is Nothing Then Return False

            'NodeNaming
            'get name and location
            If clsDev.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NODE_NAMING) = True Then
                'get location and node naming name

                If clsDev.FoundDevice IsNot Nothing Then
                    ' Nulls from the found device are changed to empty strings, so the Trim calls
                    ' below cannot fail.
                    clsDev.Node_Name_Retrieved = clsDev.FoundDevice.ZWRoot.Node_Name_Retrieved
                    If clsDev.Node_Name_Retrieved Is Nothing Then clsDev.Node_Name_Retrieved = ""
                    clsDev.Node_Location_Retrieved = clsDev.FoundDevice.ZWRoot.Node_Location_Retrieved
                    If clsDev.Node_Location_Retrieved Is Nothing Then clsDev.Node_Location_Retrieved = ""
                End If

                ' Only the name decides whether to query. A node with a stored name but a blank
                ' location is not asked again unless the scan is Full.
                If String.IsNullOrEmpty(clsDev.Node_Name_Retrieved.Trim()) = True Or SyncScanType = SyncType.Full Then
                    Util.LogInfo("Getting node name and location name from node " & clsDev.Node_ID.ToString & "...", Res, "")


                    objZW = DM.GetNodeIF(clsDev.Node_ID, MyNetwork.HomeID)
                    ' Location is fetched before the name. Both results pass through
                    ' FilterCharacters before being checked or stored.
                    Dim DNLocationName As String = objZW.App.NODE_NAMING_NODE_LOCATION_GET(clsDev.Node_ID)

                    'check for 'bad' characters on the location
                    DNLocationName = FilterCharacters(DNLocationName)

                    ' A reply that is blank after filtering is stored as an empty string, so the
                    ' stored value is never null.
                    If String.IsNullOrEmpty(DNLocationName.Trim()) = False Then
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " reports it's location is: " & DNLocationName, Res, "")
                        clsDev.Node_Location_Retrieved = DNLocationName
                    Else
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " did not report it's location or location not set, using the default location.", Res, "")
                        clsDev.Node_Location_Retrieved = ""
                    End If

                    Dim DNNodeName As String = objZW.App.NODE_NAMING_NODE_NAME_GET(clsDev.Node_ID)

                    'check for 'bad' characters on the node name
                    DNNodeName = FilterCharacters(DNNodeName)


                    If String.IsNullOrEmpty(DNNodeName.Trim()) = False Then
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " reports it's name is: " & DNNodeName, Res, "")
                        clsDev.Node_Name_Retrieved = DNNodeName
                    Else
                        Util.LogInfo("Node " & clsDev.Node_ID.ToString & " did not report it's name or name not set, using the default name.", Res, "")
                        clsDev.Node_Name_Retrieved = ""
                    End If

                    ' The write-back happens only when a query was made. Otherwise the values
                    ' copied from the found device stay on the object in place.
                    colDevicesCreate.Item(CDIndex) = clsDev
                End If
            End If


            Return True

        Catch ex As Exception
            Util.LogError("Exception getting the Node Naming information for node " & clsDev.Node_ID.ToString & ": " & ex.Message, Res, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills Node_Version_Info for the entry at CDIndex. It returns True early when a version is
    ''' already known and the scan is not Full. Manufacturer 59 always sets CanDo for the version
    ''' request. A version of 0 in the reply leaves the stored info unchanged.
    ''' </summary>
    Friend Function Devices_05_XDS_AdditionalDetails_Util_Version(ByVal CDIndex As Integer, ByRef Res As ControllerFunction, ByVal SyncScanType As SyncType, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim clsDev As clsDevicesInfo = Nothing
        Dim objZW As ZWaveAPI = Nothing

        Const SubName As String = "Devices_05_AdditionalDetails_Util_Version"
        Util.LogDebug(SubName, Nothing, "")

        Try
            Try
                clsDev = colDevicesCreate.Item(CDIndex)
            Catch ex As Exception
                clsDev = Nothing
            End Try

            If clsDev Is Nothing Then Return False

            ' A non-zero _ZWave means version info was already stored, so only a Full scan asks
            ' again.
            If clsDev.Node_Version_Info._ZWave <> 0 AndAlso SyncScanType <> SyncType.Full Then
                Return True
            End If

            Dim CanDo As Boolean = False

            If clsDev.Manufacturer_ID = 59 Then
                'Schlage Z-Wave lock we ALWAYS re-query the VERSION_GET command as this will cause the lock to
                'drop to the correct baud rate for the security (at end of Initialise Security Devices)
                CanDo = True
            End If

            objZW = DM.GetNodeIF(clsDev.Node_ID, MyNetwork.HomeID)

            If clsDev.Node_Version_Info._ZWave = 0 Or SyncScanType = SyncType.Full Then
                Dim verRes As Byte
                ' Asks first for the node's version of the Version class itself. A reply of 255 is
                ' not stored in CCVersion.
                verRes = objZW.App.VERSION_VERSION_COMMAND_CLASS_GET(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION, False)

                If verRes <> 255 Then
                    objZW.MyNetwork.CCVersion(clsDev.Node_ID, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) = verRes
                End If

                ' CanDo is True only for manufacturer 59 and is passed into the version request.
                Dim ver As Class_NoObfuscation.ZWaveVersionInfo = objZW.App.VERSION_VERSION_GET(clsDev.Node_ID, CanDo)

                ' A reply with _ZWave 0 is treated as no answer, so an earlier stored value is not
                ' overwritten by zeros.
                If ver._ZWave <> 0 Then
                    clsDev.Node_Version_Info.CopyFrom(ver)
                End If

                If ver._ZWave <> 0 Then
                    If clsDev.Manufacturer_ID = 59 Then
                        'schlage
                        Dim SL_Version As ZW_ConstantsEnums.Schlage_Lock_Enum = Schlage_Lock_Enum.Unknown
                        ' Schlage_Lock classifies the entry. Only the Version1 result changes
                        ' anything below.
                        SL_Version = Schlage_Lock(clsDev)

                        If SL_Version = Schlage_Lock_Enum.Version1 Then
                            'schlage sold recently sold devices with Classes_Supported_Secure = Classes_Supported
                            'We need to correct that here 16/2/2015

                            Dim clsTest As New List(Of Zensys.ZWave.CommandClasses.Types)
                            ' For Version1 locks the secure class list is replaced outright by
                            ' this fixed list of seven classes, and Secure_Classes_Present is set.
                            ' Any secure classes the node reported before are discarded.
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ALARM)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_DOOR_LOCK)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_USER_CODE)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_CONFIGURATION)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BASIC)
                            clsTest.Add(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION)

                            If objZW.MyNetwork IsNot Nothing Then
                                objZW.MyNetwork.Classes_Supported_Secure(clsDev.Node_ID) = clsTest.ToArray
                                objZW.MyNetwork.Secure_Classes_Present(clsDev.Node_ID) = True
                            End If
                            ' The entry's root is reloaded from LocalRoot so it reflects the
                            ' replaced secure class list.
                            clsDev.ZWRoot = objZW.LocalRoot(clsDev.Node_ID)


                        End If
                    End If
                End If
            End If

            ' The entry is written back even when no version was obtained. True only means no
            ' exception occurred.
            colDevicesCreate.Item(CDIndex) = clsDev
            Return True

        Catch ex As Exception
            Util.LogError("Exception getting the Version information for node " & clsDev.Node_ID.ToString & ": " & ex.Message, Res, "")
            Return False
        End Try
    End Function

End Class
End Namespace
