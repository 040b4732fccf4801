' Answers thermostat status requests from touch clients and pushes a change message when a
' thermostat's readings differ from the last ones stored. A request names a root device reference,
' a thermostat number and a sensor number. ThermCommand_RefreshThermostatInfo loads that root
' device and fills a ThermostatInfo by scanning the root's associated child devices, using one Get
' helper per field. Each helper returns the value of the first child whose device type (and
' sometimes subtype) matches. The command replies with those fields and records a subscription.
' The refresh compares the result with the previous entry in ThermostatData and sends a
' THERMOSTATCHANGE message for each subscription whose plugin, thermostat and sensor fields match.
Imports HomeSeerAPI
Imports System.Runtime.InteropServices
Imports Scheduler

Partial Friend Class HSTServer

#Region "Commands"

#Region "Thermostat Commands"

    ''' <summary>
    ''' Expects parms as "rootRef|thermostat|sensor", for example "123|1|0". Every reply is the
    ''' request id, a pipe, and then either NOSTAT, ERROR or twelve Chr(3)-separated fields, ending
    ''' with vbStx.
    ''' </summary>
    Protected Sub ThermCommand_GetThermostatInfo(ByVal Command_Args As Command_Data, ByVal uselocal As Boolean)

        Try
            ' Split only fails on unusual input, so the Catch leaves dataArray as Nothing and the
            ' next block answers NOSTAT.
            Command_Args.dataArray = Split(Command_Args.parms, "|")

        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        Try

            ' Fewer than three fields means the thermostat or sensor number is missing, so the
            ' client gets NOSTAT and nothing is subscribed.
            If Command_Args.dataArray Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & vbStx)
            ElseIf Command_Args.dataArray.Length < 3 Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & vbStx)
            Else
                Dim TInfo As ThermostatInfo
                Dim tsi As ThermostatSubscriptionItem

                Command_Args.sRet = ""
                Dim tstatnumber As Integer = -1
                Dim sensornumber As Integer = -1

                Dim dvRoot As Scheduler.Classes.DeviceClass = Nothing

                Try
                    ' A non-numeric first field makes Convert.ToInt32 throw, and that also ends in
                    ' NOSTAT.
                    dvRoot = GetDeviceByRefLocal(Convert.ToInt32(Command_Args.dataArray(0)), uselocal)
                Catch ex As Exception
                    dvRoot = Nothing
                End Try

                If dvRoot Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & vbStx)
                Else

                    ' The sensor number is not range-checked here. Only the thermostat number must
                    ' be at least 1.
                    tstatnumber = GetStringNumber(Command_Args.dataArray(1))
                    sensornumber = GetStringNumber(Command_Args.dataArray(2))

                    If tstatnumber < 1 Then
                        Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & vbStx)
                    Else

                        tsi = New ThermostatSubscriptionItem
                        tsi.ConnectionID = Command_Args.sender.ConnectionID
                        tsi.PluginName = Command_Args.dataArray(0).Trim
                        tsi.ThermostatNumber = tstatnumber
                        tsi.SensorNumber = sensornumber
                        ' The key has the form "123~1~0". It matches the key format that the
                        ' refresh builds for ThermostatData, so the subscription and the cached
                        ' data line up.
                        tsi.KeyValue = tsi.PluginName & "~" & tsi.ThermostatNumber.ToString & "~" & tsi.SensorNumber.ToString

                        ' If the refresh returns Nothing, the field reads below throw, and the
                        ' outer Catch sends ERROR instead of a partial reply.
                        TInfo = ThermCommand_RefreshThermostatInfo(tsi.PluginName, tsi.ThermostatNumber, tsi.SensorNumber, uselocal)

                        'on return
                        Command_Args.sRet = Command_Args.sRet & TInfo.PluginName & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & TInfo.ThermostatNumber & Chr(3)

                        Command_Args.sRet = Command_Args.sRet & TInfo.SensorNumber & Chr(3)

                        ' Field order here must match the THERMOSTATCHANGE message built in the
                        ' refresh, because clients read both by position.
                        Command_Args.sRet = Command_Args.sRet & TInfo.CurrentTemp.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.HeatSet.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.CoolSet.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.ModeSet.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.FanMode.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.HoldMode.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.CurrentMode.ToString & Chr(3)
                        Command_Args.sRet = Command_Args.sRet & TInfo.CurrentFan.ToString & Chr(3)
                        ' IsOperating is a Boolean, so this last field is sent as True or False
                        ' with no trailing separator.
                        Command_Args.sRet = Command_Args.sRet & TInfo.IsOperating.ToString

                        ' The reply is sent before the subscription is stored. A failure in the
                        ' send therefore skips the subscription as well.
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

                        ' The key does not include ConnectionID. A second connection asking for
                        ' the same thermostat and sensor finds the key present and adds no entry.
                        If ThermostatSubscriptions.Contains(tsi.KeyValue) = False Then
                            ThermostatSubscriptions.Add(tsi.KeyValue, tsi)
                        End If

                        tsi = Nothing

                    End If
                End If
            End If
        Catch ex As Exception

            ' Any unexpected exception, including one from the send or the field reads, is logged
            ' and answered with ERROR.
            hs.WriteLog("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & vbStx)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the first associated child whose Device_Type equals device_type. A subtype of -1
    ''' accepts any subtype. If no child matches, the result is Nothing.
    ''' </summary>
    Private Function GetThermChildDevice(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal device_type As Integer, ByVal subtype As Integer, ByVal uselocal As Boolean) As Scheduler.Classes.DeviceClass

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        ' The search order is the order AssociatedDevices returns, so when several children match,
        ' the first one listed wins.
        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)
            If dvProw.DeviceType_Get(Nothing).Device_Type = device_type Then
                If Not subtype = -1 Then
                    If dvProw.DeviceType_Get(Nothing).Device_SubType = subtype Then
                        Return dvProw
                    End If
                Else
                    Return dvProw
                End If

            End If

        Next

        Return Nothing

    End Function


    ''' <summary>
    ''' Reads the first Temperature child with subtype 0 or 1 and returns its devValue. If no such
    ''' child exists it returns 0, which looks the same as a real reading of 0. A child that cannot
    ''' be loaded throws out to the caller.
    ''' </summary>
    Private Function GetTemp(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Double

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Temperature

                    ' Temperature children with any other subtype are skipped, and the scan moves
                    ' on.
                    If (dvProw.DeviceType_Get(Nothing).Device_SubType = 1 Or dvProw.DeviceType_Get(Nothing).Device_SubType = 0) Then
                        Return dvProw.devValue(Nothing)
                    End If

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the value of the first Setpoint child with subtype 1, or 0 if there is none.
    ''' </summary>
    Private Function GetHeatSet(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Double

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setpoint

                    If (dvProw.DeviceType_Get(Nothing).Device_SubType = 1) Then
                        Return dvProw.devValue(Nothing)
                    End If

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Same scan as GetHeatSet, but it picks the Setpoint child with subtype 2.
    ''' </summary>
    Private Function GetCoolSet(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Double

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setpoint

                    If (dvProw.DeviceType_Get(Nothing).Device_SubType = 2) Then
                        Return dvProw.devValue(Nothing)
                    End If

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the value of the first Mode_Set child, converted to Integer, or 0 if there is none.
    ''' </summary>
    Private Function GetModeSet(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Mode_Set

                    ' CInt rounds to the nearest integer with ties going to even, so 2.5 becomes 2
                    ' and 3.5 becomes 4.
                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the value of the first Fan_Mode_Set child as an Integer, or 0 if there is none.
    ''' </summary>
    Private Function GetFanMode(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Fan_Mode_Set

                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Fills HoldMode from the first Setback child's value as an Integer, or 0 if there is none.
    ''' </summary>
    Private Function GetHoldMode(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Setback

                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        Return 0

    End Function


    ''' <summary>
    ''' Returns the value of the first child whose Device_Type is 9. If there is none, it scans the
    ''' children again through GetModeSet, so a thermostat without that child reports its mode
    ''' setting as the current mode.
    ''' </summary>
    Private Function GetCurrentMode(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer
        Dim devtype As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            devtype = dvProw.DeviceType_Get(Nothing).Device_Type

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case 9

                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        'incase of no CurrentMode return the ModeSet

        Return GetModeSet(dvRoot, uselocal)

    End Function

    ''' <summary>
    ''' Returns the value of the first Fan_Status child as an Integer, or 0 if there is none.
    ''' </summary>
    Private Function GetCurrentFan(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Fan_Status

                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the first Operating_State child's value as an Integer. The refresh turns any nonzero
    ''' value into True.
    ''' </summary>
    Private Function GetOperating(ByRef dvRoot As Scheduler.Classes.DeviceClass, ByVal uselocal As Boolean) As Integer

        Dim dvProw As Scheduler.Classes.DeviceClass
        Dim DRef As Integer

        Dim arr() As Integer = dvRoot.AssociatedDevices(Nothing)
        For Each DRef In arr
            dvProw = GetDeviceByRefLocal(DRef, uselocal)

            Select Case dvProw.DeviceType_Get(Nothing).Device_Type

                Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Thermostat.Operating_State

                    Return CInt(dvProw.devValue(Nothing))

            End Select

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Builds a fresh ThermostatInfo for the root device named by PlugInName, which must parse as a
    ''' device reference. It stores the result in ThermostatData and notifies matching subscriptions
    ''' only when the result differs from the stored one. It returns Nothing if the root cannot be
    ''' loaded or any required field fails.
    ''' </summary>
    Friend Function ThermCommand_RefreshThermostatInfo(ByVal PlugInName As String, ByVal ThermostatNumber As Integer, ByVal SensorNumber As Integer, ByVal uselocal As Boolean) As ThermostatInfo
        Dim tsi As ThermostatSubscriptionItem
        Dim tstatinfo As ThermostatInfo
        Dim oldtstatinfo As ThermostatInfo
        Dim dictitm As DictionaryEntry

        Try
            WriteDebug("Refreshing thermostat info")

            ' The cache is emptied before any device lookup in this refresh.
            dvCache.Clear()
            Dim dvRoot As Scheduler.Classes.DeviceClass = Nothing
            Try
                ' CInt throws on a non-numeric PlugInName, and the empty Catch turns that into a
                ' Nothing result.
                dvRoot = GetDeviceByRefLocal(CInt(PlugInName), uselocal)
            Catch ex As Exception

            End Try
            If dvRoot Is Nothing Then Return Nothing

            tstatinfo = New ThermostatInfo
            tstatinfo.PluginName = PlugInName
            tstatinfo.ThermostatNumber = ThermostatNumber
            tstatinfo.SensorNumber = SensorNumber

            ' Each field is set to a placeholder before its read. The first six reads return
            ' Nothing when they fail, so their placeholders never reach a caller.
            tstatinfo.CurrentTemp = -999.999

            Try
                tstatinfo.CurrentTemp = GetTemp(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetTemp" & PlugInName)
                Return Nothing
            End Try

            tstatinfo.HeatSet = -999.999

            Try
                tstatinfo.HeatSet = GetHeatSet(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetHeatSet" & PlugInName)
                Return Nothing
            End Try


            tstatinfo.CoolSet = -999.999

            Try
                tstatinfo.CoolSet = GetCoolSet(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetCoolSet " & PlugInName)
                Return Nothing
            End Try


            tstatinfo.ModeSet = -999

            Try
                tstatinfo.ModeSet = GetModeSet(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetModeSet " & PlugInName)
                Return Nothing
            End Try


            tstatinfo.FanMode = -999

            Try
                tstatinfo.FanMode = GetFanMode(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetFanMode " & PlugInName)
                Return Nothing
            End Try

            tstatinfo.HoldMode = -999

            Try
                tstatinfo.HoldMode = GetHoldMode(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetHoldMode " & PlugInName)
                Return Nothing
            End Try


            tstatinfo.CurrentMode = -999

            Try
                tstatinfo.CurrentMode = GetCurrentMode(dvRoot, uselocal)

            Catch ex As Exception

                WriteDebug("Error accessing thermostat plugin GetCurrentMode " & PlugInName)

                Return Nothing

            End Try

            ' Failures reading CurrentFan and IsOperating are only logged. The result then keeps
            ' -999 and False and is still stored and sent.
            tstatinfo.CurrentFan = -999

            Try
                tstatinfo.CurrentFan = GetCurrentFan(dvRoot, uselocal)
            Catch ex As Exception

                WriteDebug("WARNING accessing thermostat plugin CurrentFan, may not be supported " & PlugInName)
            End Try

            tstatinfo.IsOperating = False

            Try
                ' Any nonzero Operating_State value, for example 1 or 2, gives True.
                tstatinfo.IsOperating = GetOperating(dvRoot, uselocal) <> 0
            Catch ex As Exception

                WriteDebug("WARNING accessing thermostat plugin IsOperating, may not be supported " & PlugInName)

            End Try

            ' The key is built the same way as the subscription key in
            ' ThermCommand_GetThermostatInfo, for example "123~1~0".
            tstatinfo.KeyValue = tstatinfo.PluginName & "~" & tstatinfo.ThermostatNumber & "~" & tstatinfo.SensorNumber
            oldtstatinfo = New ThermostatInfo
            ' On the first refresh for a key there is no stored entry, so the new info is compared
            ' with an empty ThermostatInfo. The result is then stored and broadcast.
            If ThermostatData.Contains(tstatinfo.KeyValue) = True Then
                oldtstatinfo = CType(ThermostatData(tstatinfo.KeyValue), ThermostatInfo)
            End If

            'update all with the new values
            If tstatinfo.Equals(oldtstatinfo) = False Then
                'wasn't the same, send out changes
                ThermostatData(tstatinfo.KeyValue) = tstatinfo

                WriteDebug("THERMOSTAT Change detected")
                'send changes
                For Each dictitm In ThermostatSubscriptions
                    ' Subscriptions are matched on plugin, thermostat and sensor fields rather
                    ' than on the key string. Each matching entry causes one send.
                    tsi = CType(dictitm.Value, ThermostatSubscriptionItem)
                    If tsi.PluginName = tstatinfo.PluginName Then
                        If tsi.ThermostatNumber = tstatinfo.ThermostatNumber Then
                            If tsi.SensorNumber = tstatinfo.SensorNumber Then
                                'send changes
                                Dim tstr As String = "THERMOSTATCHANGE|"

                                ' This uses the same field order as the direct reply, but with
                                ' THERMOSTATCHANGE in place of the request id.
                                tstr = tstr & tstatinfo.PluginName & Chr(3)

                                tstr = tstr & tstatinfo.ThermostatNumber & Chr(3)

                                tstr = tstr & tstatinfo.SensorNumber & Chr(3)

                                tstr = tstr & tstatinfo.CurrentTemp.ToString & Chr(3)
                                tstr = tstr & tstatinfo.HeatSet.ToString & Chr(3)
                                tstr = tstr & tstatinfo.CoolSet.ToString & Chr(3)
                                tstr = tstr & tstatinfo.ModeSet.ToString & Chr(3)
                                tstr = tstr & tstatinfo.FanMode.ToString & Chr(3)
                                tstr = tstr & tstatinfo.HoldMode.ToString & Chr(3)
                                tstr = tstr & tstatinfo.CurrentMode.ToString & Chr(3)
                                tstr = tstr & tstatinfo.CurrentFan.ToString & Chr(3)
                                tstr = tstr & tstatinfo.IsOperating.ToString

                                ' The message goes through HST_Server.SendToClients and is not
                                ' addressed to the subscription's ConnectionID.
                                HST_Server.SendToClients(tstr & vbStx)
                            End If
                        End If
                    End If
                Next

            End If

            ' The new info is returned whether or not it changed, so the caller always gets
            ' current readings.
            Return tstatinfo

        Catch ex As Exception

            ' Exceptions outside the per-field Try blocks, such as those from the data store or
            ' the broadcast, are logged and produce Nothing.
            hs.WriteLog("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message)
            Return Nothing

        End Try

    End Function


#End Region


#End Region

End Class
