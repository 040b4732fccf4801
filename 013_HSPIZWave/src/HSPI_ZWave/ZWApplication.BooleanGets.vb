' Each method turns one Z-Wave Get request for a device record into a pass/fail answer, or into a
' count or version record, for callers in the rest of the class. Most of them share one path:
' reject a missing device or ZWData, decide whether a reply the caller already holds is usable,
' check the node with InvalidNode, send the lower-level GET for the device's command class
' instance, then judge the returned bytes. The shared verdict is that a five-byte "ERROR" reply
' fails, a reply shorter than the method's minimum fails, and Nothing passes only when the caller
' chose not to wait. The last two methods differ: the user code method returns a number and stores
' it on ZWData, and the version method copies the result into the root device and saves it to the
' database.
Imports HomeSeerAPI
Imports Scheduler
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web
Imports System.Data.SQLite
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports ZW = HSPI_ZWave.ZW_ConstantsEnums
Imports System.Linq

Namespace HSPI_ZWave
Partial Class ZWApplication

#Region "Base calls"

    ''' <summary>
    ''' The optional Data lets a caller pass a reply it already has, so no request is sent. For
    ''' example, a 4-byte Data leaves Result False, skips the GET, passes the length check and
    ''' returns True, while Nothing or a 2-byte array triggers a fresh request.
    ''' </summary>
    Friend Function SENSOR_BINARY_SENSOR_BINARY_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim Result As Boolean = False
        ' Result means a request must be sent: there is no reply, or it is too short to use.
        If Data IsNot Nothing Then
            If Data.Length < 3 Then Result = True
        Else
            Result = True
        End If

        Dim Node As Integer = zd.Node_ID
        ' And does not short-circuit, so InvalidNode runs even when Result is False; only when
        ' both are true does the method stop before sending anything.
        If Result And InvalidNode(Node) Then
            Util.LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
            Return False
        End If

        If Result Then
            ' Versions above 1 call the V2 form, which also passes the stored sensor type in
            ' ccs_Type; version 1 and below sends the plain request.
            If zd.ZWData.CommandClass_Version > 1 Then
                Data = SENSOR_BINARY_SENSOR_BINARY_GET_V2(Node, zd.ZWData.ccs_Type, eWait, zd.ZWData.CommandClass_Instance, Priority)
            Else
                Data = SENSOR_BINARY_SENSOR_BINARY_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If
        End If

        If Data IsNot Nothing Then
            ' A reply of exactly five bytes that reads "ERROR" in the system default encoding is
            ' the failure marker, so it is tested before the length rule.
            If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                Return False
            End If
            ' Under three bytes counts as no usable reply, whether it came from the caller or from
            ' the request.
            If Data.Length < 3 Then
                Util.LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                Return False
            End If
            Return True
        Else
            ' Nothing is the expected result when the request was queued without waiting, so that
            ' counts as success; with any other wait mode it means no reply came back.
            If eWait = ZW.eWaitOrNot.DoNotWait Then
                Return True
            Else
                Util.LogDebug("GetSet_SensorBinary called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' There is no Data parameter, so every call that passes the checks sends a request.
    ''' </summary>
    Friend Function SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' A sensor type below 1 cannot be put in the request, so the method logs and returns False
        ' before touching the node.
        If zd.ZWData.ccs_Type < 1 Then
            Util.LogWarning("Z-Wave Multilevel Sensor device " & DeviceName(zd.dvRef) & " is missing Sensor Type information - cannot update sensor status.")
            Util.LogDebug("Z-Wave Multilevel Sensor device " & DeviceName(zd.dvRef) & " is missing Sensor Type information - cannot update sensor status.")
            Return False
        End If

        If InvalidNode(zd.Node_ID) Then
            Util.LogError("Node ID from Parent or Child could not be established when attempting to get Sensor Multilevel data from " & DeviceName(zd.dvRef))
            Return False
        End If

        Dim data() As Byte = Nothing

        Util.LogDebug("Get_Set_SensorMultilevel is requesting the level for device " & DeviceName(zd.dvRef) & ", Instance=" & zd.ZWData.CommandClass_Instance.ToString)
        ' Below version 5 the frame is built with type and scale both 0; from version 5 on it
        ' carries the stored ccs_Type and ccs_Scale.
        If zd.ZWData.CommandClass_Version < 5 Then
            data = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(zd.Node_ID, eWait, zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, 0, 0), Priority)
        Else
            data = SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET(zd.Node_ID, eWait, zd.ZWData.CommandClass_Instance, SENSOR_MULTILEVEL_SENSOR_MULTILEVEL_GET_Frame(zd.ZWData.CommandClass_Version, zd.ZWData.ccs_Type, zd.ZWData.ccs_Scale), Priority)
        End If

        ' bReturn has the opposite sense to the other methods' flags: True here marks a failed
        ' read.
        Dim bReturn As Boolean = False
        If data IsNot Nothing Then
            If data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(data) = "ERROR" Then
                Return False
            End If
            ' This method needs at least five bytes. For example, a 4-byte reply is a failure, and
            ' so is a 5-byte "ERROR" reply, which returns earlier.
            If data.Length < 5 Then
                bReturn = True
            End If
        Else
            ' The empty branch leaves bReturn False, so Nothing with DoNotWait passes.
            If eWait = ZW.eWaitOrNot.DoNotWait Then
            Else
                bReturn = True
            End If
        End If
        If bReturn Then
            ' Failures are logged only when the caller waited, and the debug line also needs
            ' gDebugLog. A short reply under DoNotWait still returns False, but silently.
            If eWait = ZW.eWaitOrNot.Wait Then Util.LogWarning("Failed to get updated sensor information for " & DeviceName(zd.dvRef) & ", Sensor: " & zd.ZWData.ccs_Type.ToString & ".")
            If eWait = ZW.eWaitOrNot.Wait Then If gDebugLog Then Util.LogDebug("Failed to get updated sensor information for " & DeviceName(zd.dvRef) & ", Sensor: " & zd.ZWData.ccs_Type.ToString & ".")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Binary and multilevel switches share one lower-level GET; the flag passed to it tells it
    ''' which kind of request to build.
    ''' </summary>
    Friend Function SWITCH_SWITCH_MULTILEVEL_BINARY_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim Result As Boolean = False
        If Data IsNot Nothing Then
            If Data.Length < 3 Then Result = True
        Else
            Result = True
        End If

        Dim Node As Integer = zd.Node_ID
        If Result And InvalidNode(Node) Then
            Util.LogDebug("GetSet_Switch called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
            Return False
        End If

        If Result Then
            ' The flag is True only for SwitchBinary; any other command class gets False.
            If zd.ZWData.CommandClass = Zensys.ZWave.CommandClasses.Types.SwitchBinary Then
                Data = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(Node, eWait, True, zd.ZWData.CommandClass_Instance, Priority)
            Else
                Data = SWITCH_SWITCH_MULTILEVEL_BINARY_GET(Node, eWait, False, zd.ZWData.CommandClass_Instance, Priority)
            End If
        End If

        If Data IsNot Nothing Then
            If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                Return False
            End If

            If Data.Length < 3 Then
                Util.LogDebug("GetSet_Switch called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                Return False
            End If

            Return True
        Else
            ' Unlike the sensor and thermostat methods, this tests for Wait, so any wait mode
            ' other than Wait counts a missing reply as success.
            If eWait = ZW.eWaitOrNot.Wait Then
                Util.LogDebug("GetSet_Switch called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                Return False
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Same pattern as the sensor binary method, but wrapped in Try so an exception from the lower
    ''' GET or from logging becomes a logged False.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_MODE_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        ' Node is declared outside Try so the Catch block can log it; it is still 0 if the
        ' exception happens before it is assigned.
        Dim Node As Integer
        Try
            Dim Result As Boolean = False
            If Data IsNot Nothing Then
                If Data.Length < 3 Then Result = True
            Else
                Result = True
            End If

            Node = zd.Node_ID
            If Result And InvalidNode(Node) Then
                Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            If Result Then
                ' This GET takes the whole device record, not just the node number as the other
                ' thermostat calls do.
                Data = THERMOSTAT_THERMOSTAT_FAN_MODE_GET(zd, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If

                If Data.Length < 3 Then
                    Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If

                Return True
            Else
                If eWait = ZW.eWaitOrNot.DoNotWait Then
                    Return True
                Else
                    Util.LogDebug("GetSet_THERMOSTAT_FAN_MODE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                    Return False
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception getting THERMOSTAT FAN MODE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT FAN MODE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the fan mode method, except the lower GET receives the node number instead of
    ''' the device record.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_FAN_STATE_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim Node As Integer
        Try
            Dim Result As Boolean = False
            If Data IsNot Nothing Then
                If Data.Length < 3 Then Result = True
            Else
                Result = True
            End If

            Node = zd.Node_ID
            If Result And InvalidNode(Node) Then
                Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            If Result Then
                Data = THERMOSTAT_THERMOSTAT_FAN_STATE_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If

                If Data.Length < 3 Then
                    Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If

                Return True
            Else
                If eWait = ZW.eWaitOrNot.DoNotWait Then
                    Return True
                Else
                    Util.LogDebug("GetSet_THERMOSTAT_FAN_STATE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                    Return False
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception getting THERMOSTAT FAN STATE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT FAN STATE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' There is no Data parameter, so once the node checks out a request is always sent.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_MODE_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Try
            If InvalidNode(zd.Node_ID) Then
                Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            Dim Data() As Byte = Nothing
            Data = THERMOSTAT_THERMOSTAT_MODE_GET(zd.Node_ID, eWait, zd.ZWData.CommandClass_Instance, Priority)

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If

                If Data.Length < 3 Then
                    Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If

                Return True
            Else
                If eWait = ZW.eWaitOrNot.DoNotWait Then
                    Return True
                Else
                    Util.LogDebug("GetSet_THERMOSTAT_MODE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                    Return False
                End If
            End If
        Catch ex As Exception
            ' This Catch reads zd.Node_ID again rather than a local copy.
            Util.LogError("Exception getting THERMOSTAT MODE for " & DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT MODE for " & DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the fan state method, for the operating state request.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim Node As Integer
        Try
            Dim Result As Boolean = False
            If Data IsNot Nothing Then
                If Data.Length < 3 Then Result = True
            Else
                Result = True
            End If

            Node = zd.Node_ID
            If Result And InvalidNode(Node) Then
                Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            If Result Then
                Data = THERMOSTAT_THERMOSTAT_OPERATING_STATE_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If

                If Data.Length < 3 Then
                    Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If

                Return True
            Else
                If eWait = ZW.eWaitOrNot.DoNotWait Then
                    Return True
                Else
                    Util.LogDebug("GetSet_THERMOSTAT_OPERATING_STATE called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                    Return False
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception getting THERMOSTAT OPERATING STATE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT OPERATING STATE for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This method uses a four-byte minimum in both places, for deciding whether to re-query and
    ''' for accepting a reply. For example, a 3-byte Data that would pass the fan methods triggers a
    ''' fresh request here.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_SETBACK_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Dim Node As Integer
        Try
            Dim Result As Boolean = False
            If Data IsNot Nothing Then
                If Data.Length < 4 Then Result = True
            Else
                Result = True
            End If

            Node = zd.Node_ID
            If Result And InvalidNode(Node) Then
                Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            If Result Then
                Data = THERMOSTAT_THERMOSTAT_SETBACK_GET(Node, eWait, zd.ZWData.CommandClass_Instance, Priority)
            End If

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If

                ' This must match the threshold at the top, or a supplied reply could skip the
                ' request and then be rejected.
                If Data.Length < 4 Then
                    Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If

                Return True
            Else
                If eWait = ZW.eWaitOrNot.DoNotWait Then
                    Return True
                Else
                    Util.LogDebug("GetSet_THERMOSTAT_SETBACK called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                    Return False
                End If
            End If
        Catch ex As Exception
            Util.LogError("Exception getting THERMOSTAT SETBACK for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT SETBACK for " & DeviceName(zd.dvRef) & " (" & Node.ToString & ") Ex=" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The setpoint type comes from ccs_Type and goes into the request frame, so there is no
    ''' caller-supplied reply to reuse.
    ''' </summary>
    Friend Function THERMOSTAT_THERMOSTAT_SETPOINT_GET_Boolean(ByRef zd As clsZWaveDevice, ByVal eWait As ZW.eWaitOrNot, ByVal Priority As Boolean) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        Try
            If InvalidNode(zd.Node_ID) Then
                Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & DeviceName(zd.dvRef) & " but the Node ID could not be found.")
                Return False
            End If

            Dim Data() As Byte = Nothing
            ' A missing setpoint type returns False without any log message, after the node check
            ' has passed.
            If zd.ZWData.ccs_Type < 1 Then Return False
            Data = THERMOSTAT_THERMOSTAT_SETPOINT_GET(zd.Node_ID, THERMOSTAT_THERMOSTAT_SETPOINT_GET_Frame(zd.ZWData.ccs_Type), eWait, zd.ZWData.CommandClass_Instance, Priority)

            ' When not waiting, the result is success straight away, whatever the lower GET
            ' returned.
            If eWait = ZW.eWaitOrNot.DoNotWait Then Return True

            If Data IsNot Nothing Then
                If Data.Length = 5 AndAlso System.Text.Encoding.Default.GetString(Data) = "ERROR" Then
                    Return False
                End If
                ' Setpoint replies need at least five bytes; a 5-byte "ERROR" reply was already
                ' caught by the check above.
                If Data.Length < 5 Then
                    Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.")
                    Return False
                End If
            Else
                Util.LogDebug("GetSet_THERMOSTAT_SETPOINT called for " & DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.")
                Return False
            End If
        Catch ex As Exception
            Util.LogError("Exception getting THERMOSTAT SETPOINT for " & DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
            Util.LogDebug("Exception getting THERMOSTAT SETPOINT for " & DeviceName(zd.dvRef) & " (" & zd.Node_ID.ToString & ") Ex=" & ex.Message)
            Return False
        End Try
        ' A usable reply falls out of the If block to this single success return.
        Return True

    End Function

    ''' <summary>
    ''' Returns -1 for a missing device, missing ZWData or invalid node; otherwise it returns
    ''' whatever count the lower GET reports.
    ''' </summary>
    Friend Function USER_CODE_USERS_NUMBER_GET_Real(ByRef zd As clsZWaveDevice) As Integer
        Dim Max As Integer = 0
        If zd Is Nothing Then Return -1
        If zd.ZWData Is Nothing Then Return -1

        If InvalidNode(zd.Node_ID) Then Return -1

        Max = USER_CODE_USERS_NUMBER_GET(zd.Node_ID, zd.ZWData.CommandClass_Instance)
        ' Only a positive count is stored in User_Codes_Count, so a reply of 0 or below is
        ' returned but leaves the stored count unchanged.
        If Max > 0 Then
            If gDebugLog Then
                Util.LogDebug("Device " & DeviceName(zd) & " reports that it supports " & Max.ToString & " user codes.")
            End If
            zd.ZWData.User_Codes_Count = Max
        End If
        Return Max

    End Function

    ''' <summary>
    ''' Always returns an instance: a new, empty ZWaveVersionInfo when the device, its data or its
    ''' Version class support is missing.
    ''' </summary>
    Friend Function VERSION_VERSION_GET_Real(ByRef zd As clsZWaveDevice, Optional ByVal NoQueue As Boolean = False) As Class_NoObfuscation.ZWaveVersionInfo

        Dim Result As New Class_NoObfuscation.ZWaveVersionInfo
        If zd Is Nothing Then Return Result
        If zd.ZWData Is Nothing Then Return Result

        Dim ZWResponseFrame() As Byte = Nothing
        Dim ZWResponseFrameBurst() As Byte = Nothing

        ' The support check uses the root device's class list, not the child record's.
        If Not zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Version) Then Return Result
        Dim SendSecure As Boolean = False
        ' When the root's Manufacturer_ID equals 59, the request is sent with SendSecure set; any
        ' other manufacturer uses the default of False.
        If zd.ZWRoot.Manufacturer_ID = 59 Then SendSecure = True
        Result = VERSION_VERSION_GET(zd.Node_ID, SendSecure)

        ' A _ZWave value of 0.0 is treated as no answer, so the stored version info and the
        ' database are left untouched.
        If Not Result._ZWave = 0.0F Then
            zd.ZWRoot.Node_Version_Info.CopyFrom(Result)
            ' A failure while saving is swallowed, so the caller still receives the version result
            ' after it has been copied into the root.
            Try
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)
            Catch ex As Exception
            End Try
        End If
        Return Result

    End Function

#End Region

End Class
End Namespace
