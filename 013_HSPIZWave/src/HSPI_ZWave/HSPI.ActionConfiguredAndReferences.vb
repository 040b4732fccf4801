' Checks serialized Z-Wave event actions for the HomeSeer plug-in interface. ActionConfigured
' deserializes the action's DataIn bytes into an EvACT_ZWAVE and resolves its network by the
' four-byte home ID. It also looks up the device by reference when one is given, then applies
' checks for each subtype to a single result flag. ActionReferencesDevice uses the same
' deserialization guard and then only compares the stored device reference. Both copy the action
' subtype into ActInfo.SubTANumber before deciding.
Imports System.Web
Imports Scheduler
Imports Newtonsoft
Imports Newtonsoft.Json
Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI


#Region "HS Events"

    ''' <summary>
    ''' Missing or short data, a failed deserialization, a bad home ID or a missing network return
    ''' False at once. Otherwise retVal starts True and each failed subtype check clears it. Only
    ''' the Resume and Suspend polling branches assign it outright.
    ''' </summary>
    Public Function ActionConfigured(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Dim ee As clsZWaveDevice = Nothing
        Dim Net As clsZWNetwork_V3dot0 = Nothing
        Dim ZWE As EvACT_ZWAVE = Nothing
        Dim retVal As Boolean = True
        Dim bHaveDv As Boolean = False
        Dim bSuspendPollClearSet As Boolean = False
        ' DataIn must be longer than 10 bytes; anything shorter is treated as unconfigured and is
        ' never deserialized.
        If (ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10) Then
            Try
                ZWE = New EvACT_ZWAVE(-1)
                ' A False result from DeSerializeObject returns immediately. An exception only
                ' sets ZWE to Nothing, so the check below returns False.
                If Not Util.DeSerializeObject(ActInfo.DataIn, ZWE, "[ActionC]", False) Then Return False
            Catch ex2 As Exception
                ZWE = Nothing
            End Try
        Else
            Return False
        End If
        If ZWE Is Nothing Then Return False
        ActInfo.SubTANumber = CType(ZWE.ZA_subtype, Integer)
        ' The home ID must be exactly four bytes; Nothing or any other length fails before the
        ' network lookup.
        If (ZWE.ZA_HomeIDRaw IsNot Nothing) AndAlso (ZWE.ZA_HomeIDRaw.Length = 4) Then
            Net = Nothing
            Try
                Net = DM.Network_Get(ZWE.ZA_HomeIDRaw)
            Catch ex As Exception
                Net = Nothing
            End Try
            If Net Is Nothing Then Return False
        Else
            Return False
        End If
        ' The device lookup is optional. A reference of zero or less, a throwing lookup or a
        ' missing device just leaves bHaveDv False, and each subtype decides whether that matters.
        If ZWE.ZA_ref > 0 Then
            ee = Nothing
            Try
                ee = DM.Device_Get(ZWE.ZA_ref)
            Catch ex As Exception
                ee = Nothing
            End Try
            If ee IsNot Nothing Then bHaveDv = True
        End If

        ' Turning Nothing into empty strings lets the later Trim calls in the All On/Off, Panic
        ' and Protection branches run without null checks.
        If ZWE.Location1 Is Nothing Then ZWE.Location1 = ""
        If ZWE.Location2 Is Nothing Then ZWE.Location2 = ""

        ' Subtype values outside the enum fail. A defined subtype with no matching case, or
        ' ZW_UpdateNode, keeps the initial True.
        If [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), ZWE.ZA_subtype) Then
            Select Case ZWE.ZA_subtype
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions
                    ' The value -1 marks an unset field. Type 0 needs a color, type 1 needs a
                    ' color plus a blink setting when the color is above 0, and type 2 needs a
                    ' mode. For example, type 1 with color 3 and blink -1 gives False.
                    If ZWE.ZA_HSWX200_ActionType = -1 Then retVal = False
                    Select Case ZWE.ZA_HSWX200_ActionType
                        Case 0 : If ZWE.ZA_HSWX200_Color = -1 Then retVal = False
                        Case 1 : If ZWE.ZA_HSWX200_Color = -1 Then retVal = False
                            If ZWE.ZA_HSWX200_Color > 0 And ZWE.ZA_HSWX200_BlinkEnable = -1 Then retVal = False
                        Case 2 : If ZWE.ZA_HSWX200_Mode = -1 Then retVal = False
                    End Select
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                    If ZWE.ZA_int < 1 Then retVal = False
                    If bHaveDv AndAlso ee IsNot Nothing Then
                        Try
                            ' An exception from the support check is swallowed and leaves retVal
                            ' as it was.
                            If Not ee.ZWData.SimpleAVCommandSupported(CUShort(ZWE.ZA_int)) Then retVal = False
                        Catch exc As Exception
                        End Try
                    Else
                        retVal = False
                    End If
                    ' Only levels 0, 1, 2 and 170 are accepted, so a level of 3 fails.
                    Select Case ZWE.ZA_Level
                        Case 0, 1, 2, 170
                        Case Else : retVal = False
                    End Select
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                    ' A configuration action needs a parameter of at least 1, both the size and
                    ' value flags set, and a resolved device.
                    If ZWE.ZA_Config_Parm < 1 Then retVal = False
                    If Not ZWE.ZA_Config_Size_Set Then retVal = False
                    If Not ZWE.ZA_Config_Value_Set Then retVal = False
                    If Not bHaveDv Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                    ' The user code slot must be at least 1, and the code must exist with at least
                    ' four characters.
                    If ZWE.ZA_int < 1 Then retVal = False
                    If ZWE.ZA_UserCode Is Nothing Then retVal = False
                    If ZWE.ZA_UserCode IsNot Nothing Then
                        If ZWE.ZA_UserCode.Length < 4 Then retVal = False
                    End If
                    If Not bHaveDv Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code
                    If ZWE.ZA_int < 1 Then retVal = False
                    If Not bHaveDv Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off
                    If String.IsNullOrEmpty(ZWE.Location1.Trim) Then retVal = False
                    If String.IsNullOrEmpty(ZWE.Location2.Trim) Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_Off
                    If Not bHaveDv Then retVal = False
                    ' For a Cooper scene controller, ZA_int must also be zero or more.
                    If clsZwave.IsCooperSceneController(ee) Then
                        If ZWE.ZA_int < 0 Then retVal = False
                    End If
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On
                    If Not bHaveDv Then retVal = False
                    If clsZwave.IsCooperSceneController(ee) Then
                        If ZWE.ZA_int < 0 Then retVal = False
                    End If
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Panic_Mode_Off
                    If String.IsNullOrEmpty(ZWE.Location1.Trim) Then retVal = False
                    If String.IsNullOrEmpty(ZWE.Location2.Trim) Then retVal = False
                    ' Panic mode also requires the network's bCooperPanic flag.
                    If Not Net.bCooperPanic Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_PollNode
                    If Not bHaveDv Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Resume_Polling
                    retVal = True
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Suspend_Polling
                    ' Suspend polling is valid only when the action's clear/set flag is True; this
                    ' overrides any earlier result.
                    If Not (ZWE.mvarSuspendPollClearSet) Then
                        retVal = False
                    Else
                        retVal = True
                    End If
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                    If String.IsNullOrEmpty(ZWE.Location1.Trim) Then retVal = False
                    If String.IsNullOrEmpty(ZWE.Location2.Trim) Then retVal = False
                    ' The protection value must be 1, 2 or 3.
                    If ZWE.ZA_int < 1 Or ZWE.ZA_int > 3 Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                    If Not (bHaveDv) Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate
                    If Not bHaveDv Then retVal = False
                    ' A meter rate of zero is rejected.
                    If ZWE.ZA_Meter_Rate = 0 Then retVal = False
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                    ' Scene IDs must lie between 1 and 255, so 0 or 256 fails.
                    If ZWE.ZA_int < 1 Or ZWE.ZA_int > 255 Then retVal = False
                    Dim myMEEAScene As MEEAScenes = Nothing
                    If retVal Then
                        ' When the ID is in range and the network has no scene collection,
                        ' SceneList is called. colMD is then checked again, and if it is still
                        ' Nothing the action fails.
                        If Net.colMD Is Nothing Then
                            SceneList("Garbage", Net, ZWE)
                        End If
                    End If
                    If ZWE.ZA_string Is Nothing Then ZWE.ZA_string = ""
                    If Net.colMD Is Nothing Then
                        retVal = False
                    Else
                        If retVal Then
                            Dim bFound As Boolean = False
                            ' This is a linear search by index for a SceneID equal to ZA_int. It
                            ' skips Nothing entries and stops at the first match.
                            For X As Integer = 0 To Net.colMD.Count - 1
                                myMEEAScene = Net.colMD.GetByIndex(X)
                                If myMEEAScene Is Nothing Then Continue For
                                If myMEEAScene.SceneID = ZWE.ZA_int Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If Not bFound Then
                                retVal = False
                            Else
                                If myMEEAScene IsNot Nothing Then
                                    ' A matched scene also needs a non-blank ZA_string naming a
                                    ' scene that Net.Scene_Exists confirms.
                                    If String.IsNullOrEmpty(ZWE.ZA_string.Trim) Then retVal = False
                                    If retVal Then
                                        If Not (Net.Scene_Exists(ZWE.ZA_string)) Then retVal = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_UpdateNode
            End Select
        Else
            retVal = False
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Uses the same length and deserialization guards as ActionConfigured. It returns True only
    ''' when the stored ZA_ref equals dvRef exactly, with no network or device lookup.
    ''' </summary>
    Public Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
        Dim ZWE As EvACT_ZWAVE = Nothing
        If (ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10) Then
            Try
                ZWE = New EvACT_ZWAVE(-1)
                If Not Util.DeSerializeObject(ActInfo.DataIn, ZWE, "[ActionRD]", False) Then Return False
            Catch ex2 As Exception
                ZWE = Nothing
            End Try
        Else
            Return False
        End If
        If ZWE Is Nothing Then Return False
        ActInfo.SubTANumber = CType(ZWE.ZA_subtype, Integer)
        If ZWE.ZA_ref = dvRef Then
            Return True
        End If
        Return False
    End Function

#End Region

End Class
End Namespace
