' Builds the HTML fragment shown when a user edits a Z-Wave event action. ActionBuildUI restores
' the saved action from its serialized data, settles which network it targets, and renders a
' network picker. It then renders an action-type list filtered by that network's capability flags,
' followed by controls for the chosen subtype. Those controls mostly come from helper builders
' such as Act_SimpleAVCommand, which lists a selected device's AV commands and key modes. Every
' control name is suffixed with sUnique, and the returned string is either HTML or a plain error
' message.
Imports System.Collections.Generic
Imports Scheduler
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports System.Text
Imports Newtonsoft.Json

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI

#Region "Actions"

    ''' <summary>
    ''' Returns early with a message when there are no networks, or with only the network picker
    ''' when no network can be resolved. Otherwise the result is the action list plus the controls
    ''' for the current subtype.
    ''' </summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI

        Dim uieventScript As New StringBuilder
        Dim zda As clsZWaveDevice = Nothing
        Dim ep As clsZWNetwork_V3dot0 = Nothing
        Dim zNET As clsZWNetwork_V3dot0 = Nothing

        Dim HIDisSet As Boolean = False

        Update_Booleans()

        Dim EVA As EvACT_ZWAVE = Nothing

        'deserialize the event action
        If ActInfo.DataIn IsNot Nothing Then
            ' Payloads of ten characters or fewer are treated as no saved data, so a fresh default
            ' action is used.
            If ActInfo.DataIn.Length > 10 Then
                Try
                    EVA = New EvACT_ZWAVE(ActInfo.evRef)
                    ' A failed or throwing deserialization leaves EVA Nothing, and the next step
                    ' replaces it with a new default action for the same event.
                    If Not DeSerializeObject(ActInfo.DataIn, EVA, "[ActionBUI]") Then EVA = Nothing
                Catch ex As Exception
                    EVA = Nothing
                End Try
            End If
        End If

        If EVA Is Nothing Then EVA = New EvACT_ZWAVE(ActInfo.evRef)

        ' The saved subtype drives the numbered checks further down. For example, a saved subtype
        ' of 5 makes the protection-mode list appear.
        ActInfo.SubTANumber = CInt(EVA.ZA_subtype)

        If Globals.DM.Network_Count < 1 Then Return "There are no Z-Wave networks to work with."

        ' A usable home ID is exactly 4 bytes. When it is missing or malformed and there is
        ' exactly one network, the action is bound to that network. With several networks it stays
        ' unset so the user must choose.
        If (EVA.ZA_HomeIDRaw Is Nothing) OrElse (EVA.ZA_HomeIDRaw.Length <> 4) Then

            If Globals.DM.Network_Count = 1 Then

                Try
                    zNET = Globals.DM.Network_Get_One
                Catch ex As Exception
                    zNET = Nothing
                End Try

                If zNET Is Nothing Then Return "There is one Z-Wave network in the system but it is currently not in a valid state.  Cannot continue."
                EVA.ZA_HomeIDRaw = zNET.HomeIDRaw

            End If

        End If

        ' ep is the network matching the saved home ID. A failed lookup leaves ep Nothing, which
        ' later produces the "Choose A Network" prompt.
        If (EVA.ZA_HomeIDRaw IsNot Nothing) AndAlso (EVA.ZA_HomeIDRaw.Length = 4) Then
            ep = Nothing
            Try
                ep = Globals.DM.Network_Get(EVA.ZA_HomeIDRaw)
            Catch ex As Exception
                ep = Nothing
            End Try
        End If

        If Globals.DM.Network_Count < 1 Then Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."

        Dim NIndex As Integer = 0
        Dim zNET2 As clsZWNetwork_V3dot0 = Nothing
        Dim nets_list As New jqDropList("Network" & sUnique, "Events", True)

        ' The blank entry is added preselected; the network matching ep is also flagged selected
        ' in the loop below.
        nets_list.AddItem(" ", "", True)

        Dim zNs As clsZWNetwork_V3dot0() = Nothing
        zNs = Globals.DM.Network_Get_All()
        ' The loop counts only non-null networks in NIndex and remembers the first one in zNET2 as
        ' the fallback.
        If (zNs IsNot Nothing) AndAlso zNs.Count > 0 Then
            For Each zNet In zNs

                HIDisSet = False

                If zNet Is Nothing Then Continue For

                If (ep IsNot Nothing) Then If (ep.HomeID = zNet.HomeID) Then HIDisSet = True

                NIndex = NIndex + 1

                If zNET2 Is Nothing Then zNET2 = zNet

                nets_list.AddItem(zNet.HomeID & " (" & Globals.DM.GetFriendly(zNet.HomeID) & ")", zNet.HomeID, HIDisSet)

            Next
        Else
            Return "There are no valid Z-Wave networks currently in the system.  Cannot continue."
        End If

        ' With a single usable network no list is shown; its ID goes into a hidden field and
        ' overrides any saved home ID. For example, three entries of which two are Nothing give
        ' NIndex 1 and take this path.
        If NIndex < 2 AndAlso zNET2 IsNot Nothing Then
            uieventScript.Append(AddHidden("Network" & sUnique, zNET2.HomeID))
            ep = zNET2
            EVA.ZA_HomeIDRaw = ep.HomeIDRaw

        Else

            If ep Is Nothing Then
                uieventScript.Append("Choose A Network: " & nets_list.Build & "<br>" & vbCrLf & vbCrLf)
            Else
                uieventScript.Append("Network: " & nets_list.Build & "<br>" & vbCrLf & vbCrLf)
            End If


        End If

        ' Without a resolved network the action list cannot be filtered, so only the network
        ' picker is returned.
        If ep Is Nothing Then Return uieventScript.ToString

        Dim dl As New jqDropList("ZWAType" & sUnique, "Events", True)

        Dim foundmatch As Boolean = False

        Try

            dl.AddItem("(Choose A Z-Wave Action)", "-1", True)

            ' The WX200 entry is added here so it comes first, and the loop skips it so it is not
            ' listed twice.
            If ep.bHasWX200Device Then

                dl.AddItem(ZW_Action_String(ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions), System.Convert.ToInt32(ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions).ToString, IIf(EVA.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions, True, False))

            End If

            ' Each enum value is shown only if the network reports the matching capability; values
            ' with no Case here are always listed.
            For Each ZWAct As ZW_ConstantsEnums.ZWave_EventAction_Type In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type))

                Select Case ZWAct
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Configuration
                        If Not ep.bConfigSet Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Send_Infrared
                        If Not ep.bSimpleAV Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On
                        If Not ep.bSwitchAll Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                        If Not ep.bProtection Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Meter_Rate, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Reset_Meter
                        If Not ep.bMeter Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_On, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Scene_Off
                        If Not ep.bScene Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Remove_User_Code, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_User_Code
                        If Not ep.bUserCodes Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_HSWX200_Actions
                        Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Indicator, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Set_Indicator_Dimming
                        If Not ep.bIndicator Then Continue For
                    Case HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_CooperTech_PanelMode, HSPI_ZWave.ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_CooperTech_PanicMode
                        If Not ep.bCooperPanic Then Continue For
                End Select

                ' Only entries added in this loop count, so a network offering nothing but the
                ' WX200 entry still gets the error below.
                foundmatch = True

                dl.AddItem(ZW_Action_String(ZWAct), Convert.ToInt32(ZWAct).ToString(), IIf(EVA.ZA_subtype = ZWAct, True, False))

            Next

            If foundmatch = False Then
                Return HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices in the system that can work with any of the Z-Wave Action Commands.</font>"
            End If

            uieventScript.Append(dl.Build() & AddNBSP(4))

            ' These subtypes also need a location filter, rebuilt from the two locations saved on
            ' the action.
            Select Case EVA.ZA_subtype
                Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_On, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_All_Off, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection _
                    , ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_CooperTech_PanelMode, ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_CooperTech_PanicMode

                    uieventScript.Append(LocationDrops(sUnique, EVA.Location1, EVA.Location2))

            End Select

            ' The protection mode is stored in ZA_int as 1 to 3; the blank entry carries -1.
            If ActInfo.SubTANumber = 5 Then

                Dim pdl As jqDropList = New jqDropList("ProtectionMode" & sUnique, "Events", True)
                pdl.AddItem(" ", "-1", True)

                pdl.AddItem("Protection Off", "1", IIf(EVA.ZA_int = 1, True, False))
                pdl.AddItem("Sequence Mode", "2", IIf(EVA.ZA_int = 2, True, False))
                pdl.AddItem("No Local Operation", "3", IIf(EVA.ZA_int = 3, True, False))

                uieventScript.Append("Mode:" & pdl.Build())

            End If

            ' Subtypes 3 and 4 share one scene list built from the selected network.
            If ActInfo.SubTANumber = 3 Or ActInfo.SubTANumber = 4 Then

                uieventScript.Append(SceneList(sUnique, ep, EVA))

            End If

            If ActInfo.SubTANumber = 6 Then

                uieventScript.Append(PollNodeList(sUnique, ep, EVA))

            End If

            If ActInfo.SubTANumber = 11 Then

                ' The buttonset posts the strings "True" or "False", and the checked label mirrors
                ' the saved ZA_SuspendPollClear flag.
                Dim bg As New jqRadioButton("SuspendPollClear" & sUnique, "Events", True)
                bg.toolTip = "Choose the clear option desired.  You may choose to have all device polls which are already queued in the poll queue to still be processed, or to clear that queue resulting in an immediate cease to polling."

                bg.buttonset = True
                bg.values.Add("Clear Poll Queue", "True")
                bg.values.Add("Do Not Clear Poll Queue", "False")

                If EVA.ZA_SuspendPollClear = True Then
                    bg.checked = "Clear Poll Queue"
                Else
                    bg.checked = "Do Not Clear Poll Queue"
                End If

                uieventScript.Append(bg.Build() & vbCrLf)

            End If

            If ActInfo.SubTANumber = 15 Then

                ' zda is still Nothing here, so the helper looks the device up itself from
                ' EVA.ZA_ref.
                uieventScript.Append(Act_SimpleAVCommand(zda, ep, EVA, sUnique) & vbCrLf)

            End If

            If ActInfo.SubTANumber = 14 Then

                uieventScript.Append(Act_ConfigurationSetting(zda, ep, EVA, sUnique) & vbCrLf)

            End If

            ' Subtypes 100 and 101 share the indicator list.
            If ActInfo.SubTANumber = 100 Or ActInfo.SubTANumber = 101 Then

                uieventScript.Append(IndicatorList(sUnique, ep, EVA))

            End If

            ' Subtypes 9 and 10 share the user-code list.
            If ActInfo.SubTANumber = 9 Or ActInfo.SubTANumber = 10 Then

                uieventScript.Append(UserCodeList(sUnique, ep, EVA))

            End If

            If ActInfo.SubTANumber = 7 Then

                uieventScript.Append(MeterList(sUnique, ep, EVA))

            End If

            ' Subtype 8 reuses the meter list and adds a numeric rate box, six wide, prefilled
            ' from ZA_Meter_Rate.
            If ActInfo.SubTANumber = 8 Then

                uieventScript.Append(MeterList(sUnique, ep, EVA))

                Dim txtb As New jqTextBox("MeterRate" & sUnique, "number", EVA.ZA_Meter_Rate.ToString, "Events", 6, True)
                uieventScript.Append(AddNBSP(4) & "Meter Rate:" & txtb.Build)


            End If

            If ActInfo.SubTANumber = 16 Then
                uieventScript.Append(Act_HSWX200Setting(zda, ep, EVA, sUnique) & vbCrLf)
            End If

        Catch ex As Exception

            ' The error is both logged and appended after whatever HTML was already built, so the
            ' user sees a partial form with the message.
            Util.LogError("Exception in Z-Wave Action/Build UI: " & ex.Message)
            uieventScript.Append("Exception in Z-Wave Action/Build UI: " & ex.Message)

        End Try

        Return uieventScript.ToString

    End Function

    ''' <summary>
    ''' Builds the Simple AV Command UI
    ''' </summary>
    Friend Function Act_SimpleAVCommand(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE, ByVal sUnique As String) As String


        Dim bok As Boolean = True
        Dim jb As jqButton = Nothing

        Dim b As New StringBuilder

        Try

            If b Is Nothing Then Return "Error, string object is Nothing for Simple AV Command Action"

            ' A network is required because the AV device list below is built from it.
            If zNet Is Nothing Then Return "Error, Network has not been selected."

            If EVA Is Nothing Then Return "Error, Action object is Nothing"

            ' The command table loaded from the resource is needed to turn command numbers into
            ' labels.
            If ZWave_Utils.SimpleAVCommands Is Nothing OrElse ZWave_Utils.SimpleAVCommands.Count < 1 Then Return "Error, the Simple AV Commands failed to get loaded from the resource."

            ' The device list is appended before any device checks, so the user can still pick a
            ' device when the checks below stop early.
            b.Append(SimpleAVList(sUnique, zNet, EVA))

            ' With no device chosen, or a reference that no longer exists, only the device list is
            ' returned.
            If EVA.ZA_ref < 1 Then Return b.ToString
            If Not (Globals.DM.Device_Exists(EVA.ZA_ref)) Then Return b.ToString

            ' zd is ByRef: a passed-in device is kept only if it matches the saved reference;
            ' otherwise it is reloaded, and the caller's variable changes too.
            If zd IsNot Nothing Then If zd.dvRef <> EVA.ZA_ref Then zd = Nothing

            If zd Is Nothing Then zd = Globals.DM.Device_Get(EVA.ZA_ref)

            If zd Is Nothing Then
                b.Append("(Device " & EVA.ZA_ref.ToString & " not found.)")
                b.Append("<br>" & vbCrLf)
                Return b.ToString
            End If

            ' The device's own command class must be Simple AV Control; other devices get a note
            ' instead of command lists.
            If zd.ZWData.CommandClass <> CommandClasses.Types.CommandClass_SimpleAVControl Then
                b.Append("(Device " & EVA.ZA_ref.ToString & " is not a Simple AV device.)")
                b.Append("<br>" & vbCrLf)
                Return b.ToString
            End If

            ' Support_UShort holds the command numbers the device reported. Without it there is
            ' nothing to list, so a rescan is suggested.
            If (zd.ZWData.Support_UShort Is Nothing) OrElse (zd.ZWData.Support_UShort.Length < 1) Then
                b.Append("Device " & Util.DeviceName(EVA.ZA_ref) & " does not have information on its supported AV Commands. Rescanning the device may fix this issue.")
                b.Append("<br>" & vbCrLf)
                Return b.ToString
            End If

            b.Append("Command:")

            Dim dl As jqDropList

            Dim ISSelect As Boolean = False
            Dim sAV As clsSimpleAVCommandRec = Nothing

            dl = New jqDropList("SimpleAVCommand" & sUnique, "Events", True)
            dl.AddItem("(Select)", "-1", True)
            ' Each reported number must also pass SimpleAVCommandSupported and exist in the loaded
            ' table; numbers that fail either check are skipped silently.
            For Each s As UInt16 In zd.ZWData.Support_UShort
                If zd.ZWData.SimpleAVCommandSupported(s) = False Then Continue For
                Try
                    sAV = ZWave_Utils.SimpleAVCommands(s)
                Catch ex As Exception
                    sAV = Nothing
                End Try
                If sAV Is Nothing Then Continue For
                ISSelect = False
                ' The saved command number lives in ZA_int, so the entry matching it is
                ' preselected.
                If s = EVA.ZA_int Then ISSelect = True
                dl.AddItem(sAV.Label & " (" & sAV.CommandNo.ToString & ")", sAV.CommandNo.ToString, ISSelect)
            Next

            b.Append(dl.Build)
            b.Append(AddNBSP(2))

            b.Append("Command&nbsp;Key:")
            dl = New jqDropList("SimpleAVKey" & sUnique, "Events", True)

            ' The key mode is saved in ZA_Level and compared as a byte; only the four enum values
            ' handled below produce entries.
            For Each k As Byte In [Enum].GetValues(GetType(ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key))
                ISSelect = False
                If EVA.ZA_Level = k Then ISSelect = True
                Select Case k
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.Key_Down
                        dl.AddItem("Key Down", k.ToString, ISSelect)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.Key_Up
                        dl.AddItem("Key Up", k.ToString, ISSelect)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.Key_Hold
                        dl.AddItem("Key Keep-Alive (Stay Down)", k.ToString, ISSelect)
                    Case ZW_ConstantsEnums.ZW_SIMPLE_AV_CONTROL_Key.Key_Toggle
                        dl.AddItem("Key Toggle (Down-Up)", k.ToString, ISSelect)
                End Select
            Next

            b.Append(dl.Build())

            Return b.ToString

        Catch ex As Exception

            ' Failures come back as text in the form rather than being thrown to the caller.
            Return "Exception generating Simple AV Command action: " & ex.Message

        End Try


    End Function

#End Region

End Class
End Namespace
