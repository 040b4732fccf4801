' Builds HomeSeer devices from the pending node entries in colDevicesCreate, using the Z-Wave node
' interface from DM and the network state in MyNetwork. One routine asks a node for its Switch
' Multilevel version and supported switch types, then stores the masked result in both the entry
' and its command class record. The other walks every pending entry in order: it creates the root
' device, counts the command classes that should become children, and then creates the child
' devices. Each step logs its outcome against Res, and the collection entries are the state shared
' between the two routines.
Option Strict Off
Option Explicit On
#If Not ISNOTHS Then
Imports System.Collections.Generic

Imports HomeSeerAPI
Imports System.Security.Cryptography
Imports Newtonsoft.Json
#End If

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports System

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "Create HS Devices"


    ''' <summary>
    ''' Returns silently for a bad index, another command class, a known version below 3, or an
    ''' aborted Res, so callers can pass every command class through it.
    ''' </summary>
    Private Sub Devices_06_XDS_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL(ByVal CDIndex As Integer, ByRef CI As clsZWaveDataV3dot0, _
                                                   ByVal ccType As Zensys.ZWave.CommandClasses.Types, ByRef vByte As Byte, ByRef Priority As Boolean, _
                                                   ByRef Instance As Integer, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        Dim CDI As clsDevicesInfo = Nothing
        Try
            CDI = colDevicesCreate.Item(CDIndex)
        Catch ex As Exception
            CDI = Nothing
        End Try
        If CDI Is Nothing Then
            Exit Sub
        End If

        If ccType <> CommandClasses.Types.SWITCH_MULTILEVEL Then
            Exit Sub
        End If
        ' A version of &HFF means "unknown" and is allowed through to be resolved below; for
        ' example, 2 exits here while &HFF and 3 continue.
        If vByte < 3 And vByte <> &HFF Then
            Exit Sub
        End If
        If Res IsNot Nothing AndAlso Res.Abort Then
            Exit Sub
        End If

        LogDebug("Devices_06_NodeClassFeatures_ClassUtil_SWITCH_MULTILEVEL")

        ' Skips the network round trip when version 3 or higher is already known and at least two
        ' support bytes are cached, unless this is a full sync.
        If CI.CommandClass = CommandClasses.Types.SWITCH_MULTILEVEL _
            AndAlso CI.CommandClass_Version > 2 _
            AndAlso CI.CommandClass_Version <> &HFF _
            AndAlso CI.Support_Byte IsNot Nothing _
            AndAlso CI.Support_Byte.Length > 1 _
            AndAlso SyncScanType <> ZW_ConstantsEnums.SyncType.Full Then
            Exit Sub
        End If

        Dim aDevice As ZWaveAPI = Nothing
        Try
            aDevice = DM.GetNodeIF(CDI.Node_ID, MyNetwork.HomeID)

            ' The version found is cached in MyNetwork.CCVersion and in the entry so later passes
            ' can skip this query; failures to cache are ignored.
            If vByte = &HFF Then ' the highest VERSION_VERSION_CLASS_SUPPORTED_GET

                vByte = aDevice.App.VERSION_VERSION_CLASS_GET_CD(CDI, CommandClasses.Types.SWITCH_MULTILEVEL)

                If vByte <> &HFF Then            ' is supported
                    CI.CommandClass_Version = vByte
                    Try
                        MyNetwork.CCVersion(CDI.Node_ID, CommandClasses.Types.SWITCH_MULTILEVEL) = vByte
                    Catch ex As Exception
                    End Try
                    Try
                        CDI(ccType, Instance, -1, -1, -1) = CI
                    Catch ex As Exception
                    End Try
                End If
            End If

            ' Still &HFF after the query means the node never reported a version, so the supported
            ' types cannot be requested.
            If vByte = &HFF Then

                LogWarning("Could not get the SWITCH command class version for node " & CDI.Node_ID.ToString & " " & IIf(Instance > 0, " at endpoint " & Instance.ToString, "") & ".", Res)

                Exit Sub
            End If

            ' The Supported Get request only exists from version 3 of the command class.
            If vByte < 3 Then
                Exit Sub
            End If

            Dim ccResponse() As Byte = Nothing
            ccResponse = aDevice.App.SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SUPPORTED_GET(CDI.Node_ID, Instance, Priority)
            ' The expected reply is the command class id, command &H7, then two type bytes; a
            ' length above 3 guarantees that indexes 2 and 3 exist.
            If ccResponse IsNot Nothing AndAlso ccResponse.Length > 3 Then
                If ccResponse(0) = CommandClasses.Types.SWITCH_MULTILEVEL AndAlso ccResponse(1) = &H7 Then
                    ' good response
                    Dim arr(1) As Byte
                    ' Only the low five bits of each type byte are kept, e.g. &HE3 And &H1F gives
                    ' &H03.
                    arr(0) = ccResponse(2) And &H1F
                    arr(1) = ccResponse(3) And &H1F
                    CDI.Support_Byte = arr
                    CI.support_byte_switch_multilevel = arr
                Else
                    LogWarning("Received an invalid response from node " & CDI.Node_ID.ToString & " to the Switch Multilevel Supported Get request" & IIf(Instance > 0, " for endpoint " & Instance.ToString, "") & ".", Res)

                    Exit Sub
                End If
            Else
                LogWarning("Node " & CDI.Node_ID.ToString & " did not respond to the Switch Multilevel Supported Get request" & IIf(Instance > 0, " for endpoint " & Instance.ToString, "") & ".", Res)

                Exit Sub
            End If

            ' The updated record is written back to the entry, and the entry back to the
            ' collection, so later creation steps see the new support bytes.
            Try
                CDI(ccType, Instance, -1, -1, -1) = CI
            Catch ex As Exception
            End Try
            Try
                colDevicesCreate.Item(CDIndex) = CDI
            Catch ex As Exception
            End Try

        Catch ex As Exception
            LogError("Exception in Class SubDevice for CC-SWITCH_MULTILEVEL (> V3): " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles each pending entry in index order: the root device first, then its children. Any
    ''' exception stops the loop, so the remaining entries are skipped.
    ''' </summary>
    Friend Sub Devices_10_CreateRootDevice(ByVal NoQueue As Boolean, ByVal SyncScanType As ZW_ConstantsEnums.SyncType, ByRef Res As ControllerFunction)

        If colDevicesCreate Is Nothing Then Exit Sub
        If colDevicesCreate.Count < 1 Then Exit Sub

        Dim i As Integer
        Dim RootCreatedOK As Boolean
        Dim CDI As clsDevicesInfo = Nothing
        Dim ChildrenCount As Integer
        Dim ChildrenCreated As Integer
        Dim ChildrenTotal As Integer
        Dim WarüningAlreadyIssued As Boolean = False

        Try


            For i = 0 To colDevicesCreate.Count - 1

                ' Both flags are reset for each node so that a warning for one node does not
                ' suppress messages for the next.
                RootCreatedOK = False
                WarüningAlreadyIssued = False

                ' The util's return value reports overall success, while RootCreatedOK separately
                ' says whether a root now exists; only when both are true are children attempted.
                If Devices_10_CreateRootDevice_Util(i, NoQueue, SyncScanType, Res, RootCreatedOK) Then

                    If RootCreatedOK Then
                        '
                        ' The Root Device has been created succesfully, or it already exists
                        '
                        ' Find out how many devices we have to create (wake-up devices get updated)
                        '
                        Try
                            CDI = colDevicesCreate(i)
                        Catch ex As Exception
                            CDI = Nothing
                        End Try
                        If CDI Is Nothing Then
                            Continue For
                        End If

                        ' The count is taken from the entry's recorded command classes; zero means
                        ' the node needs only its root.
                        ChildrenCount = Count_Device_Command_Classes(CDI)

                        If ChildrenCount < 1 Then
                            '
                            ' No devices to create, we are done
                            '
                            Continue For
                        End If

                        '
                        ' It may be the case that some devices have recorded their command classes in HomeSeer
                        ' However, if they have not been interrogated during this session, the list of 
                        ' available Devices may be empty.  In this case, we should sent them a make info
                        ' 
                        If CDI.ChildClassesCount < 1 Then
                            LogWarning("The device at node " & CDI.Node_ID.ToString & " should result in " & ChildrenCount.ToString & " child devices being created, but the node interrogation currently has " & CDI.ChildClassesCount.ToString & ".  This may still result in a successful child creation.", Res)
                            ' Sleeping nodes cannot be interrogated now, so a wake-up sync is
                            ' queued for when the node next wakes.
                            If CDI.NotListening AndAlso CDI.FoundDevice IsNot Nothing Then
                                Devices_80_QueueWakeUpSync(CDI.FoundDevice)
                            End If
                            WarüningAlreadyIssued = True
                        End If

                        ChildrenCreated = 0
                        ChildrenTotal = 0
                        If Devices_20_CreateChildDevices_Util(CDI, NoQueue, SyncScanType, Res, ChildrenCreated, ChildrenTotal) Then

                            ' When nothing was expected or created and the earlier warning already
                            ' explained why, the summary line is left out.
                            If ChildrenCreated = 0 And ChildrenTotal = 0 And WarüningAlreadyIssued Then
                                'We are done, was displayed earlier
                            Else
                                LogInfo(ChildrenCreated.ToString & " out of " & ChildrenTotal.ToString & " Child devices of node " & CDI.Node_ID.ToString & " were created successfully.", Res)
                            End If

                        Else

                            ' A failed child creation on a sleeping node during a light sync is
                            ' expected and is not reported again.
                            If CDI.NotListening And SyncScanType = ZW_ConstantsEnums.SyncType.Light Then
                                'We are done, was displayed earlier
                            Else
                                If Not WarüningAlreadyIssued Then
                                    LogWarning(ChildrenCreated.ToString & " out of " & ChildrenTotal.ToString & " Child devices of node " & CDI.Node_ID.ToString & " were created with errors.", Res)
                                End If
                            End If
                        End If

                    End If

                Else
                    '
                    ' Root device creation failed
                    '
                    Try
                        CDI = colDevicesCreate.Item(i)
                    Catch ex As Exception
                        CDI = Nothing
                    End Try

                    ' The error names the node when its entry can still be read, and falls back to
                    ' a generic message otherwise.
                    If CDI Is Nothing Then
                        LogError("Creation of a root device in HomeSeer failed.  Make sure the newly added node is awake and try again.", Res)
                    Else
                        LogError("Creation of the root device in HomeSeer for node " & CDI.Node_ID.ToString & " failed.  Make sure the device is awake and try again.", Res)
                    End If
                End If

            Next i
        Catch ex As Exception
            ' Reported through Res so the caller sees that root creation stopped partway through
            ' the collection.
            LogError("Exception Creating Root Devices: " & ex.Message, Res)
        End Try

    End Sub

#End Region

End Class
End Namespace
