' Builds the HTML sentence that the host's event editor shows for a saved Z-Wave action, and
' supplies the name those actions are listed under. ActionFormatUI deserializes the stored bytes
' into an EvACT_ZWAVE and resolves the Z-Wave network from its 4-byte home ID. It looks up the
' chosen device when one is referenced, then branches on the action subtype to assemble text in a
' StringBuilder. User choices are wrapped in the "event_Txt_Selection" style and problems in
' "event_Txt_Error". Unusable stored data ends early with a fixed "not yet fully configured"
' message, while missing choices within a subtype appear as inline hints rather than exceptions.
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.ScsServices.Client
Imports Newtonsoft

Imports HSPI_ZWave.ZW_ConstantsEnums


Namespace HSPI_ZWave

Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI


#Region "Plug-In Action/Event Code"

#Region "FormatUI for Action"

    ''' <summary>
    ''' Has three kinds of result: the fixed not-configured text when the data, home ID or network
    ''' cannot be resolved; error-styled hints when a subtype's required choices are missing or out
    ''' of range; otherwise a descriptive sentence. The RGB LED, infrared and configuration cases
    ''' return from inside the Select, and the others fall through to the final Return, which yields
    ''' the same string.
    ''' </summary>
    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI

        ' LID collects output fragments in order. Every branch appends to it, and so does the
        ' exception handler, so a failure partway through a branch still returns the text built so
        ' far plus the exception message.
        Dim LID As New StringBuilder
        Dim zDev As clsZWaveDevice = Nothing
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        ' CA2 stays Nothing for any unusable input, so one Nothing test after deserializing turns
        ' all such cases into the not-configured text.
        Dim CA2 As EvACT_ZWAVE = Nothing
        ' Any validation failure inside a subtype branch sets LocErr. Once it is True, that
        ' branch's descriptive sentence is suppressed and only the hints remain.
        Dim LocErr As Boolean
        Dim Loc1 As String
        Dim Loc2 As String

        ' A payload that is missing or has 10 bytes or fewer is treated as an action that was
        ' never saved, and no deserialization is attempted.
        If ActInfo.DataIn IsNot Nothing AndAlso ActInfo.DataIn.Length > 10 Then

            Try

                ' A new instance is created because DeSerializeObject fills the object it is
                ' given. A False result or any exception discards it, so partly filled data is
                ' never described.
                CA2 = New EvACT_ZWAVE(-1)
                If Not Util.DeSerializeObject(ActInfo.DataIn, CA2, "[ActionFUI]", False) Then CA2 = Nothing
            Catch ex As Exception
                CA2 = Nothing
            End Try

        Else
            Return "This action is not yet fully configured."
        End If

        If CA2 Is Nothing Then Return "This action is not yet fully configured."

        'Set the subtype ID so a change in the trigger/action can be detected
        ActInfo.SubTANumber = CA2.ZA_subtype

        'First, get the zWave network
        If CA2.ZA_HomeIDRaw Is Nothing OrElse (CA2.ZA_HomeIDRaw.Length <> 4) Then
            ' The network key must be exactly four raw bytes; a missing home ID or one of any
            ' other length cannot identify a network.
            Return "This action is not yet fully configured."
        Else
            zNet = Nothing
            Try
                ' A lookup that returns Nothing and one that throws are handled the same way, so
                ' an action whose network is gone shows as unconfigured instead of raising.
                zNet = Globals.DM.Network_Get(CA2.ZA_HomeIDRaw)
            Catch
                zNet = Nothing
            End Try
            If zNet Is Nothing Then Return "This action is not yet fully configured."
        End If

        LocErr = False
        Loc1 = ""
        Loc2 = ""
        Try
            ' These are the host's configurable names for the two location levels, trimmed and
            ' defaulting to "Room" and "Floor". They only word the location hints and summaries
            ' below.
            Loc1 = Globals.hs.GetINISetting("Display", "gLocLabel", "Room", "").Trim
            Loc2 = Globals.hs.GetINISetting("Display", "gLocLabel2", "Floor", "").Trim

            ' Only values that are members of ZWave_EventAction_Type get a description; any other
            ' stored subtype falls to the "sub-type must be chosen" hint.
            If System.Enum.IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), CA2.ZA_subtype) Then
                'The following allows using any of the event codes for an action
                Dim bHasDevice As Boolean = False
                Dim bHasFan As Boolean = False


                ' The device is looked up only for a positive reference. bHasDevice records
                ' whether the lookup produced an object, and the device-specific branches test it
                ' before touching zDev, so a deleted device yields a "must be chosen" hint rather
                ' than a null dereference.
                If CA2.ZA_ref > 0 Then
                    Try
                        zDev = Globals.DM.Device_Get(CA2.ZA_ref)
                    Catch
                        zDev = Nothing
                    End Try
                    If zDev IsNot Nothing Then
                        bHasDevice = True
                    End If
                End If

                ' Every recognised subtype's text begins with this empty error-styled font
                ' element, so the output starts with the same markup whether or not a hint
                ' follows.
                LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "</font>")

                ' Each case reads only the EvACT_ZWAVE fields that belong to its subtype; fields
                ' for other subtypes are ignored whatever they hold.
                Select Case CA2.ZA_subtype
                    Case ZWave_EventAction_Type.ZW_HSWX200_Actions
                        LID.Append("Set HomeSeer Switch RGB LEDs: ")
                        ' ZA_HSWX200_ActionType selects the operation: 0 sets the normal-mode
                        ' color, 1 sets status LEDs and 2 switches the device mode. Any other
                        ' value adds no operation text, but the device suffix is still appended.
                        Select Case CA2.ZA_HSWX200_ActionType
                            Case 0
                                LID.Append("Set Normal Mode Color to ")
                                ' In normal mode the color codes run 0 to 6, with 0 meaning White;
                                ' a code outside that range appends nothing.
                                Select Case CA2.ZA_HSWX200_Color
                                    Case 0
                                        LID.Append("White")
                                    Case 1
                                        LID.Append("Red")
                                    Case 2
                                        LID.Append("Green")
                                    Case 3
                                        LID.Append("Blue")
                                    Case 4
                                        LID.Append("Magenta")
                                    Case 5
                                        LID.Append("Yellow")
                                    Case 6
                                        LID.Append("Cyan")
                                End Select
                            Case 1
                                ' For devices that IsHSWS200 accepts, no LED number is written.
                                ' For others, LED 99 means all LEDs and any other number is shown
                                ' as stored.
                                If zDev IsNot Nothing AndAlso clsZwave.IsHSWS200(zDev) Then
                                    LID.Append("Set Status Mode Color ")
                                Else
                                    If CA2.ZA_HSWX200_LedNumber = 99 Then
                                        LID.Append("Set ALL Status Mode LED's To ")
                                    Else
                                        LID.Append("Set Status Mode LED " & CA2.ZA_HSWX200_LedNumber.ToString & " To ")
                                    End If
                                End If

                                ' This status-mode table differs from the normal-mode one: 0 is
                                ' Off and White moves to 7. The same stored color value therefore
                                ' reads differently depending on ZA_HSWX200_ActionType.
                                Select Case CA2.ZA_HSWX200_Color
                                    Case 0 : LID.Append("Off")
                                    Case 1 : LID.Append("Red")
                                    Case 2 : LID.Append("Green")
                                    Case 3 : LID.Append("Blue")
                                    Case 4 : LID.Append("Magenta")
                                    Case 5 : LID.Append("Yellow")
                                    Case 6 : LID.Append("Cyan")
                                    Case 7 : LID.Append("White")
                                End Select
                                ' Blink wording is dropped only when all LEDs are turned off (LED
                                ' 99 with color 0). Example: LED 3, color 2 and BlinkEnable 1 give
                                ' "Set Status Mode LED 3 To Green and blink", followed by the
                                ' device suffix.
                                If CA2.ZA_HSWX200_LedNumber = 99 And CA2.ZA_HSWX200_Color = 0 Then
                                    'Do nothing
                                Else
                                    If CA2.ZA_HSWX200_BlinkEnable = 1 Then
                                        LID.Append(" and blink")
                                    Else
                                        LID.Append(" and do not blink")
                                    End If
                                End If
                            Case 2
                                LID.Append("Set Device Mode to ")
                                Select Case CA2.ZA_HSWX200_Mode
                                    Case 0 : LID.Append("Normal")
                                    Case 1 : LID.Append("Status")
                                End Select
                        End Select
                        ' A reference of zero or less targets every device, so the suffix reads
                        ' "on All devices" instead of a name.
                        If CA2.ZA_ref > 0 Then
                            LID.Append(" on " & Util.DeviceName(CA2.ZA_ref))
                        Else
                            LID.Append(" on All devices")
                        End If
                        Return LID.ToString
                    Case ZWave_EventAction_Type.ZW_Send_Infrared

                        LID.Append("Device ")
                        ' The infrared case takes the device name straight from the host and does
                        ' not test bHasDevice.
                        LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.hs.DeviceName(CA2.ZA_ref) & "</font></b>")
                        LID.Append(" will send ")
                        LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                        ' ZA_Level selects the key phase, with 170 shown as a combined down-and-up
                        ' press. Any unlisted value is shown as an unknown key rather than
                        ' rejected.
                        Select Case CA2.ZA_Level
                            Case 0 : LID.Append("Key Down")
                            Case 1 : LID.Append("Key Up")
                            Case 2 : LID.Append("Key Keep-Alive")
                            Case 170 : LID.Append("Key Down and Key Up")
                            Case Else
                                LID.Append("(An Unknown/Error Key)")
                        End Select
                        LID.Append("</font></b>")
                        LID.Append(" for command ")

                        Dim foundCmd As clsSimpleAVCommandRec = Nothing
                        ' ZA_int selects an entry of ZWave_Utils.SimpleAVCommands. Any exception
                        ' from that lookup counts as no match and is reported as "Unsupported
                        ' Command #n".
                        Try
                            foundCmd = ZWave_Utils.SimpleAVCommands(CA2.ZA_int)
                        Catch
                            foundCmd = Nothing
                        End Try

                        If foundCmd IsNot Nothing Then
                            ' A command found with a blank or missing label is still accepted and
                            ' is identified by number; for example, ZA_int 42 gives "(No Label)
                            ' #42".
                            If foundCmd.Label IsNot Nothing AndAlso Not String.IsNullOrEmpty(foundCmd.Label.Trim) Then
                                LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & foundCmd.Label & "</font></b>.")
                            Else
                                LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "(No Label) #" & CA2.ZA_int.ToString & "</font></b>.")
                            End If
                        Else
                            LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "(Unsupported Command #" & CA2.ZA_int.ToString & ")</font></b>.")
                        End If

                        Return LID.ToString
                    Case ZWave_EventAction_Type.ZW_Set_Configuration
                        LID.Append("Set Configuration Parameter ")
                        LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_Config_Parm.ToString & "</font></b>")
                        LID.Append(" on device ")
                        LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.hs.DeviceName(CA2.ZA_ref) & "</font></b>")
                        LID.Append(" to value ")
                        LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_Config_Value.ToString & "</font></b>")

                        ' A size of 0 is worded as "(Use best size)."; any other size is printed
                        ' as a byte count. For example, parameter 12, value 5 and size 2 end with
                        ' "to value 5 (2 bytes).".
                        If CA2.ZA_Config_Size = 0 Then
                            LID.Append(" (Use best size).")
                        Else
                            LID.Append(" (" & CA2.ZA_Config_Size.ToString & " bytes).")
                        End If

                        Return LID.ToString
                    Case ZWave_EventAction_Type.ZW_Set_User_Code
                        ' Both user-code cases need the resolved device, because the valid slot
                        ' range comes from its ZWData.User_Codes_Count.
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device supporting User Code command class must be chosen first.)</font>")
                        Else
                            ' The location is accepted only when the device reports at least one
                            ' code slot and ZA_int is greater than 0 and not greater than
                            ' User_Codes_Count. Otherwise the location error is shown.
                            If zDev.ZWData.User_Codes_Count > 0 AndAlso CA2.ZA_int > 0 AndAlso CA2.ZA_int <= zDev.ZWData.User_Codes_Count Then
                                Dim sTmpCode As String = ""
                                ' The stored code bytes are decoded as ASCII, and a decode that
                                ' throws leaves the code empty. Only the length appears in the
                                ' text, never the digits. Example: count 30, slot 5 and bytes
                                ' decoding to four characters give "Set user code 5 on device X to
                                ' the 4 digit code provided."
                                Try
                                    Dim bTmp() As Byte = Nothing
                                    bTmp = CA2.ZA_UserCode
                                    Dim bTmp2() As Byte = Nothing
                                    bTmp2 = bTmp
                                    sTmpCode = System.Text.Encoding.ASCII.GetString(bTmp2)
                                Catch
                                    sTmpCode = ""
                                End Try
                                ' Fewer than four characters counts as unset or invalid, so a
                                ' three-character code shows the error hint even when the slot is
                                ' valid.
                                If sTmpCode IsNot Nothing AndAlso sTmpCode.Length > 3 Then
                                    LID.Append("Set user code ")
                                    LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_int.ToString & "</font></b>")
                                    LID.Append(" on device ")
                                    LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.hs.DeviceName(CA2.ZA_ref) & "</font></b>")
                                    LID.Append(" to the ")
                                    LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & sTmpCode.Length.ToString & "</font></b>")
                                    LID.Append(" digit code provided.")
                                Else
                                    LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(The user code value is not set or an invalid value was entered and cannot be used.)</font>")
                                End If
                            Else
                                LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(The user code location must be chosen first.)</font>")
                            End If
                        End If
                    Case ZWave_EventAction_Type.ZW_Remove_User_Code
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device supporting User Code command class must be chosen first.)</font>")
                        Else
                            ' Removal uses the same slot rule as setting (1 through
                            ' User_Codes_Count) but needs no code bytes.
                            If zDev.ZWData.User_Codes_Count > 0 AndAlso CA2.ZA_int > 0 AndAlso CA2.ZA_int <= zDev.ZWData.User_Codes_Count Then
                                LID.Append("Remove user code ")
                                LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_int.ToString & "</font></b>")
                                LID.Append(" on device ")
                                LID.Append("<b>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.hs.DeviceName(CA2.ZA_ref) & "</font></b>")
                            Else
                                LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(The user code location must be chosen first.)</font>")
                            End If
                        End If

                    Case ZWave_EventAction_Type.ZW_All_On, ZWave_EventAction_Type.ZW_All_Off
                        ' The two location levels are checked independently, so two hints appear
                        ' when both are blank, and the summary is written only if neither failed.
                        ' 'All' is a non-blank value and passes.
                        If String.IsNullOrEmpty(CA2.Location1.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc1 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        If String.IsNullOrEmpty(CA2.Location2.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc2 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        If Not LocErr Then
                            ' ZW_All_On and ZW_All_Off share this branch and differ only in the
                            ' verb chosen here.
                            If CA2.ZA_subtype = ZWave_EventAction_Type.ZW_All_On Then
                                LID.Append("Turn ON all Z-Wave devices in ")
                            Else
                                LID.Append("Turn OFF all Z-Wave devices in ")
                            End If
                            LID.Append(Loc1 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location1 & "</font>, and " & Loc2 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location2 & "</font>")
                        End If
                    Case ZWave_EventAction_Type.ZW_LED_Off
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            ' A positive ZA_int names one button. Zero means all buttons only when
                            ' IsSceneControllerButton rejects the device; otherwise, and for
                            ' negative values, the device is named without a button.
                            If CA2.ZA_int > 0 Then
                                LID.Append("Turn OFF the indicator on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font>")
                                LID.Append(" Button " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_int.ToString & "</font>")
                            ElseIf CA2.ZA_int = 0 And Not bHasFan And Not clsZwave.IsSceneControllerButton(zDev) Then
                                LID.Append("Turn OFF the indicator on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "All Buttons</font>")
                                LID.Append(" for device " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font>")
                            Else
                                LID.Append("Turn OFF the indicator on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font>")
                            End If
                        End If
                    Case ZWave_EventAction_Type.ZW_LED_On
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            ' Unlike LED off, the device name is always written first, and the
                            ' button wording follows using the same positive/zero rule.
                            LID.Append("Set the indicator for " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font>")
                            If CA2.ZA_int > 0 Then
                                LID.Append(" Button " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_int.ToString & "</font>")
                            ElseIf CA2.ZA_int = 0 And Not bHasFan And Not clsZwave.IsSceneControllerButton(zDev) Then
                                LID.Append(" All Buttons")
                            End If
                            ' With bHasFan True, ZA_Level is shown as a percentage for 1 to 98, as
                            ' Full On for 99 or 255, and as unset otherwise. With it False, the
                            ' level is not read and the text ends "to ON".
                            If bHasFan Then
                                With CA2
                                    Select Case .ZA_Level
                                        Case 1 To 98
                                            LID.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_Level.ToString & "%</font>")
                                        Case 99, 255
                                            LID.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "Full On</font>")
                                        Case Else
                                            LID.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Indicator Level Not Set)</font>")
                                    End Select
                                End With
                            Else
                                LID.Append(" to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "ON</font>")
                            End If
                        End If
                    Case ZWave_EventAction_Type.ZW_Panic_Mode_On, ZWave_EventAction_Type.ZW_Panic_Mode_Off
                        ' Panic mode on and off use the same two-level location check as All
                        ' On/Off, and again only the verb differs.
                        If String.IsNullOrEmpty(CA2.Location1.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc1 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        If String.IsNullOrEmpty(CA2.Location2.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc2 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        If Not LocErr Then
                            If CA2.ZA_subtype = ZWave_EventAction_Type.ZW_Panic_Mode_On Then
                                LID.Append("Enable Cooper-Wiring Panic Mode on all Z-Wave devices in ")
                            Else
                                LID.Append("Disable Cooper-Wiring Panic Mode on all Z-Wave devices in ")
                            End If
                            LID.Append(Loc1 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location1 & "</font>, and " & Loc2 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location2 & "</font>")
                        End If
                    Case ZWave_EventAction_Type.ZW_PollNode
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            ' For a parent device, the text says its children are polled rather
                            ' than the device itself.
                            If zDev.PARENT Then
                                LID.Append("Poll all of the child devices of " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font> for status.")
                            Else
                                LID.Append("Poll " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font> for status.")
                            End If
                        End If
                    Case ZWave_EventAction_Type.ZW_Resume_Polling
                        ' Resume and suspend act on the whole network, so the text uses the
                        ' network's friendly name from its HomeID and ignores any device choice.
                        LID.Append("Resume Automatic Polling on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.DM.GetFriendly(zNet.HomeID) & "</font>")
                    Case ZWave_EventAction_Type.ZW_Suspend_Polling
                        ' mvarSuspendPollClearSet records whether the clear-queue option has been
                        ' given a value. Until it has, ZA_SuspendPollClear is not read and only
                        ' the hint is shown.
                        If Not CA2.mvarSuspendPollClearSet Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(The option to clear the poll queue must be set or unset.)</font>")
                            LocErr = True
                        Else
                            LID.Append("Suspend Automatic Polling on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Globals.DM.GetFriendly(zNet.HomeID) & "</font>")

                            ' True means already-queued polls are dropped before suspending; False
                            ' means the queue is processed first.
                            If CA2.ZA_SuspendPollClear Then
                                LID.Append(" after " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "removing</font> the poll queue of any devices already queued.")
                            Else
                                LID.Append(" after processing devices already queued.")
                            End If
                        End If
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Protection
                        If String.IsNullOrEmpty(CA2.Location1.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc1 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        If String.IsNullOrEmpty(CA2.Location2.Trim) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(" & Loc2 & " must be selected or set to 'All')</font>")
                            LocErr = True
                        End If
                        ' The mode must be 1, 2 or 3. This check runs alongside the two location
                        ' checks, so up to three hints can appear at once.
                        If CA2.ZA_int < 1 Or CA2.ZA_int > 3 Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(The Protection Mode must be set.)</font>")
                            LocErr = True
                        End If
                        If Not LocErr Then
                            LID.Append("Set the Protection Mode to ")
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                            ' The range check above guarantees that one of these three labels
                            ' matches.
                            Select Case CA2.ZA_int
                                Case 1 : LID.Append("OFF")
                                Case 2 : LID.Append("Sequence")
                                Case 3 : LID.Append("Prevent Local Operation")
                            End Select
                            LID.Append("</font>")
                            LID.Append(" for all compatible devices in ")
                            LID.Append(Loc1 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location1 & "</font>, and " & Loc2 & "=" & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.Location2 & "</font>")
                        End If
                    Case ZWave_EventAction_Type.ZW_Reset_Meter
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            LID.Append("Reset the Accumulated Meter Values on " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font>")
                        End If
                    Case ZWave_EventAction_Type.ZW_Set_Meter_Rate
                        If Not bHasDevice Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave device must be chosen first.)</font>")
                        Else
                            ' ZA_Meter_Rate is printed with its default ToString formatting,
                            ' followed by "/KWh".
                            LID.Append("Set the meter rate for " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & Util.DeviceName(zDev.dvRef) & "</font> to " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & CA2.ZA_Meter_Rate.ToString & "</font>/KWh")
                        End If
                    Case ZWave_EventAction_Type.ZW_Scene_On, ZWave_EventAction_Type.ZW_Scene_Off
                        ' LocErr is still False on entry to this branch, so this test reduces to
                        ' the scene ID range 1 through 255.
                        If Not LocErr And (CA2.ZA_int < 1 Or CA2.ZA_int > 255) Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A valid Z-Wave Scene ID must be selected.)</font>")
                            LocErr = True
                        End If

                        Dim who As MEEAScenes = Nothing
                        ' When the network's scene collection colMD is Nothing, SceneList is
                        ' called with the network and this action before colMD is tested again.
                        If Not LocErr AndAlso zNet.colMD Is Nothing Then
                            SceneList("Garbage", zNet, CA2)
                        End If

                        ' ZA_string is set to an empty string when Nothing, so later reads of it
                        ' on this object do not meet Nothing.
                        If CA2.ZA_string Is Nothing Then CA2.ZA_string = ""
                        ' If colMD is still Nothing after that call, the "-A" hint is shown and no
                        ' search is made.
                        If Not LocErr AndAlso zNet.colMD Is Nothing Then
                            LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Z-Wave Scene settings could not be determined.)-A</font>")
                            LocErr = True
                        End If
                        If Not LocErr Then
                            Dim blnHadOne As Boolean = False
                            Dim idx1 As Integer
                            ' This is a linear search by position: Nothing entries are skipped and
                            ' the first scene whose SceneID equals ZA_int stays in who. Example:
                            ' with ZA_int 7, the first entry with SceneID 7 wins even if later
                            ' entries share that ID.
                            For idx1 = 0 To zNet.colMD.Count - 1
                                who = zNet.colMD.GetByIndex(idx1)
                                If who Is Nothing Then Continue For
                                If who.SceneID = CA2.ZA_int Then
                                    blnHadOne = True
                                    Exit For
                                End If
                            Next
                            ' No match gives the "-B" hint, so the suffix letter separates a
                            ' missing collection (-A) from a missing scene (-B).
                            If Not blnHadOne Then
                                LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Z-Wave Scene settings could not be determined.)-B</font>")
                                LocErr = True
                            End If
                            If Not LocErr AndAlso who IsNot Nothing Then
                                If CA2.ZA_subtype = ZWave_EventAction_Type.ZW_Scene_On Then
                                    LID.Append("ENABLE Scene ")
                                Else
                                    LID.Append("DISABLE Scene ")
                                End If
                                ' SceneType selects the wording. Aspire, SavedHSDevice (shown as
                                ' Controller) and Standalone (shown as Named) print the scene's
                                ' dvScene; Manual prints the device name; NotAScene shows Unknown
                                ' in error style; any other type adds nothing after the verb. Each
                                ' variant ends with CRLF.
                                Select Case who.SceneType
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene
                                        LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error"))
                                        LID.Append("Unknown (" & who.SceneID.ToString & ") ")
                                        LID.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Aspire
                                        LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                        LID.Append("Aspire (" & who.SceneID.ToString & ")</font>")
                                        LID.Append(" scene " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & who.dvScene)
                                        LID.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Manual
                                        LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                        LID.Append("Manual (" & who.SceneID.ToString & ")</font>")
                                        LID.Append(" on device " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & who.DeviceName)
                                        LID.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice
                                        LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                        LID.Append("Controller (" & who.SceneID.ToString & ")</font>")
                                        LID.Append(" scene " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & who.dvScene)
                                        LID.Append("</font>" & vbCrLf)
                                    Case ZW_ConstantsEnums.ZWave_Scene_Type.Standalone
                                        LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                        LID.Append("Named (" & who.SceneID.ToString & ")</font>")
                                        LID.Append(" scene " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & who.dvScene)
                                        LID.Append("</font>" & vbCrLf)
                                End Select
                            End If

                        End If
                    ' This subtype appends no description, so its result is only the leading empty
                    ' font element.
                    Case ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_Get_Meter_Values

                End Select
            Else
                LID.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(A Z-Wave Action sub-type must be chosen.)</font>")
            End If
        Catch ex As Exception
            ' Any exception raised in the branches is logged, and its message is appended after
            ' the text already built, so the editor shows the partial output followed by the error
            ' instead of failing.
            Dim sError As String = "Exception in Z-Wave Action/Format UI: " & ex.Message
            Util.LogError(sError, Nothing, "")
            LID.Append("Exception in Z-Wave Action/Format UI: " & ex.Message)
        End Try

        Return LID.ToString

    End Function

    ''' <summary>
    ''' Every action number gets the same heading, so the argument does not affect the result.
    ''' </summary>
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return "Z-Wave Actions"
        End Get
    End Property

#End Region


#End Region


End Class

End Namespace
