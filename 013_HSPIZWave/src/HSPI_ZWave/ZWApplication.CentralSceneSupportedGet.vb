' Asks a node which Central Scene scenes it has and which keys each scene supports, and returns
' them as an array of clsCentralSceneKeys numbered from 1. A Supported Get frame goes out through
' mvarAPI.MASTER_Send_Data, which waits for the reply. The reply is checked for class, command and
' length. It is then parsed either by its per-key layout or, for version 1 or a short report, with
' a fixed default key set. Any failed step logs and returns False, and SceneKeys is written only
' once parsing finishes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Returns True only when at least one scene was read. Passing GetVer1 as True skips the
    ''' per-key fields even if the node sent them.
    ''' </summary>
    Friend Function CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET(ByVal NodeID As Byte, _
                                                            ByRef SceneKeys() As clsCentralSceneKeys, _
                                                            ByVal GetVer1 As Boolean, _
                                                            Optional ByVal Instance As Integer = -1) As Boolean

        'constructing the Central Scene Supported Get frame

        If InvalidNode(NodeID) Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: dv has an invalid Node ID.", Nothing, "")
            Return False
        End If

        Dim cmd(1) As Byte
        Dim getdata() As Byte = Nothing

        cmd(0) = &H5B
        cmd(1) = &H1

        Try
            ' The call waits for a reply of this class. 0x02 is the report command, which is
            ' checked again below. A False result or an exception both leave getdata as Nothing.
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, cmd, True, CommandClasses.Types.CENTRAL_SCENE, New Byte() {&H2}, getdata, False, _
                                            ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                            ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                getdata = Nothing
            End If

        Catch ex As Exception
            getdata = Nothing
        End Try

        If getdata Is Nothing Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is Nothing.", Nothing, "")
            Return False
        End If

        ' Byte 0 is the class, byte 1 the command and byte 2 the scene count, so anything shorter
        ' cannot be parsed.
        If getdata.Length < 3 Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is < 3 in Length.", Nothing, "")
            Return False
        End If

        If (Not (getdata(0) = &H5B)) Or (Not (getdata(1) = &H2)) Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Data from GET is not SCENE_SUPPORTED_REPORT.", Nothing, "")
            Return False
        End If

        '-----------CentralSceneVersionkey1to3 list--------
        Dim CentralSceneVersionKeyList As New List(Of clsCentralSceneKeys)

        Dim CSKChainLink As clsCentralSceneKeys = Nothing

        Dim NumCentralScenes As Byte = getdata(2)

        Dim last_SlowRefresh As Boolean = False
        Dim last_bytes_per_key As Byte
        ' The per-key layout is read only when the caller allows it and the report carries byte 4,
        ' the first key byte. Otherwise every scene gets the version 1 default.
        If Not (GetVer1) AndAlso (getdata.Length > 4) Then
            '------------Report with supported keys per scene ---------------------
            If gDebugLog Then LogDebug("Central Scene SCENE_SUPPORTED_REPORT from node " & NodeID.ToString & "=: " & ZWaveAPI.Debug_Frame(getdata), Nothing, "")

            Try
                ' Byte 3 holds flags: bit 0 selects one shared key block, and bits 1 and 2 give
                ' bytes per key. For example, 0x05 gives shared mode with (0x05 And 0x06) >> 1 = 2
                ' bytes per key.
                If (getdata(3) And &H1) = &H1 Then last_SlowRefresh = True
                last_bytes_per_key = (getdata(3) And &H6) >> 1 ' bits 2-1 (bytes per key) shifted right 1 bit

                ' In shared mode every scene copies the same block starting at byte 4, so the
                ' frame only needs 4 + bytes-per-key bytes.
                If last_SlowRefresh Then
                    For count1 As Integer = 1 To NumCentralScenes
                        CSKChainLink = New clsCentralSceneKeys
                        CSKChainLink.SceneNumber = count1

                        ' If insufficient array length is returned, it means there's a possible error.
                        '  Return a false.
                        If getdata.Length < (4 + last_bytes_per_key) Then
                            LogDebug("For Node " & NodeID.ToString & ", Central Scene " & count1.ToString & " encountered a short data frame. (Bytes per key=" & last_bytes_per_key.ToString & ")", Nothing, "")
                            Return False
                        End If

                        CSKChainLink.Supported_Keys_1 = getdata(4)
                        If last_bytes_per_key > 1 Then
                            CSKChainLink.Supported_Keys_2 = getdata(4 + 1)
                        End If
                        If last_bytes_per_key > 2 Then
                            CSKChainLink.Supported_Keys_3 = getdata(4 + 2)
                        End If
                        CentralSceneVersionKeyList.Add(CSKChainLink)
                    Next
                Else
                    Dim cursor As Integer
                    For count1 As Integer = 1 To NumCentralScenes
                        CSKChainLink = New clsCentralSceneKeys
                        CSKChainLink.SceneNumber = count1

                        ' If insufficient array length is returned, it means there's a possible error.
                        '  Return a false.
                        cursor = (count1 - 1) * last_bytes_per_key + 4
                        ' Each scene owns its own block at 4 + (scene - 1) × bytes per key. With 2
                        ' bytes per key, scene 3 starts at byte 8 and the frame must be at least
                        ' 10 bytes long. A shorter frame fails the whole call.
                        If getdata.Length < (cursor + last_bytes_per_key) Then
                            LogDebug("For Node " & NodeID.ToString & ", Central Scene " & count1.ToString & " encountered a short data frame. (Bytes per key=" & last_bytes_per_key.ToString & ")", Nothing, "")
                            Return False
                        End If

                        ' Supported_Keys_1 is read even when bytes per key is 0, and in that case
                        ' every scene reads byte 4.
                        CSKChainLink.Supported_Keys_1 = getdata(cursor)
                        If last_bytes_per_key > 1 Then
                            CSKChainLink.Supported_Keys_2 = getdata(cursor + 1)
                        End If
                        If last_bytes_per_key > 2 Then
                            CSKChainLink.Supported_Keys_3 = getdata(cursor + 2)
                        End If
                        CentralSceneVersionKeyList.Add(CSKChainLink)
                    Next
                End If
            Catch
                'possible error here. (End of Array?)
            End Try
        Else
            '------------Default way of central scene V1 -----------------------------------------------
            If gDebugLog Then LogDebug("Central Scene SCENE_SUPPORTED_REPORT (V1) from node " & NodeID.ToString & "=: " & ZWaveAPI.Debug_Frame(getdata), Nothing, "")
            Try
                For count1 As Integer = 1 To NumCentralScenes
                    CSKChainLink = New clsCentralSceneKeys
                    CSKChainLink.SceneNumber = count1
                    ' Version 1 reports carry no key data, so each scene gets mask 0x07 (the three
                    ' lowest bits set) in its first key byte and zero in the other two.
                    CSKChainLink.Supported_Keys_1 = &H7
                    CSKChainLink.Supported_Keys_2 = &H0
                    CSKChainLink.Supported_Keys_3 = &H0
                    CentralSceneVersionKeyList.Add(CSKChainLink)
                Next
            Catch
                'possible error here. (End of Array?)
            End Try
        End If

        Try
            ' An exception during parsing is swallowed above, so the array holds the scenes built
            ' up to that point.
            SceneKeys = CentralSceneVersionKeyList.ToArray
        Catch ex As Exception
            LogDebug("Central Scene Supported Get (Node " & NodeID.ToString & ") exception copying Scenes to SceneKeys array for return: " & ex.Message, Nothing, "")
            Return False
        End Try

        If SceneKeys Is Nothing Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Scene list is empty.", Nothing, "")
            Return False
        End If

        ' A report with a scene count of 0 builds no scenes and ends here, though SceneKeys has
        ' already been replaced by an empty array.
        If SceneKeys.Length < 1 Then
            LogDebug("CENTRAL_SCENE_CENTRAL_SCENE_SUPPORTED_GET ERROR: Scene list is empty.", Nothing, "")
            Return False
        End If

        Return True
    End Function


End Class
End Namespace
