' Turns the form values posted back from the Z-Wave event-action editor into the serialized action
' record that the host stores with the event. ActionProcessPostUI first rebuilds an EvACT_ZWAVE
' from the stored bytes, or starts a new one. It then makes two passes over the posted controls:
' the first settles which network applies, and the second writes every recognized control into the
' action. Finally it serializes the action into DataOut. The network must be settled before the
' second pass because scene selection reads that network's scene collection. Errors are reported
' as text in sResult, and on failure the original action bytes are handed back unchanged.
Imports System
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Ports
Imports System.Security
Imports System.Text


Imports VB = Microsoft.VisualBasic
Imports HomeSeerAPI
Imports System.Web
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Text.Encoding
Imports Convert = System.Convert






Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI
#Region "HSPI Implemented Functions from IPlugInApi Interface which need to be exposed"


    ''' <summary>
    '''     Process the HTML built by Web_UI(), allowing user to modify event action values, 
    '''     then build the byte array DataOut for saving in the event data file 
    ''' </summary>
    ''' <param name="PostData">content of HTML Control variables returned from Web_UI()</param>
    ''' <param name="ActInfoIN">trigger number within the event and event reference number is provided.</param>
    ''' <returns> HSPI.strMultiReturn </returns>
    ''' <remarks>
    '''     Data + A,C,T,S are pre-set starting points of the data string.
    ''' Else, create a new data string containing the starting A,C,T,S codes that help identify
    ''' which event, action data belongs to the HSPI.  Otherwise you will receive action data that
    ''' was created for a different HSPI.
    ''' Identify a TAG denoting where your UI is in the Action List.
    ''' Then, using the return structure, build the string in DataOut.  
    ''' </remarks>
    Public Function ActionProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal ActInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI


        ' The result starts as a no-op, with an empty sResult, the incoming action bytes as
        ' DataOut and the incoming trigger/action info. Every early return and every failure path
        ' therefore leaves the stored action as it was.
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ret.DataOut = ActInfoIN.DataIn
        ret.TrigActInfo = ActInfoIN

        ' With nothing posted there is nothing to apply, so the caller gets its own data back
        ' untouched.
        If PostData Is Nothing Then
            Return ret
        End If

        If PostData.Count < 1 Then
            Return ret
        End If

        Dim stb_MailMessage As New StringBuilder()


        Dim name = ""
        Dim value = ""
        Dim dNetwork As clsZWNetwork_V3dot0 = Nothing
        Dim zwDev As clsZWaveDevice = Nothing


        ' evZ is the working copy of the action. Every later step reads and writes its fields, and
        ' it is what gets serialized at the end.
        Dim evZ As EvACT_ZWAVE = Nothing

        ' Stored data of 10 bytes or fewer is treated as no saved action, so a fresh action is
        ' built instead of deserializing.
        If (ActInfoIN.DataIn IsNot Nothing) AndAlso (ActInfoIN.DataIn.Length > 10) Then

            Try

                ' The object is created with the event reference so DeSerializeObject has a target
                ' to fill. If that call returns False or throws, the partly filled object is
                ' discarded.
                evZ = New EvACT_ZWAVE(ActInfoIN.evRef)
                If (Not DeSerializeObject(ActInfoIN.DataIn, evZ, "[ActionPPUI]", False)) Then

                    evZ = Nothing
                End If

            Catch ex As Exception
                evZ = Nothing
            End Try

        End If

        ' Either there were no usable stored bytes or they could not be read, so a default action
        ' for this event reference is used.
        If (evZ Is Nothing) Then
            evZ = New EvACT_ZWAVE(ActInfoIN.evRef)
        End If
        ' Takes the subtype from the loaded or default action.
        ActInfoIN.SubTANumber = evZ.ZA_subtype


        'NEW: we must always assign a Network ID, no matter what the subtype.
        If (evZ.ZA_HomeIDRaw IsNot Nothing) AndAlso (evZ.ZA_HomeIDRaw.Length = 4) Then
            ' A stored raw home ID counts only if it is exactly four bytes. It gives the starting
            ' network when the form does not pick another one, and any exception from the lookup
            ' leaves dNetwork as Nothing.
            dNetwork = Nothing
            Try
                dNetwork = DM.Network_Get(evZ.ZA_HomeIDRaw)
            Catch ex As Exception

                dNetwork = Nothing
            End Try
        End If

        ' Everything below is guarded. An unexpected exception returns the untouched result with
        ' an error message in sResult.
        Try
            Dim data() As Byte = Nothing

            ' Special Case Add Add/Death Event if network changed
            ' has to be thought through - if disabled: events will go and won't be re-established if device is added manually to HS
            If PostData IsNot Nothing Then
                If PostData.Count > 0 Then
                    ' The first pass acts only on the "Network" control, so the chosen network is
                    ' known before the second pass handles controls whose meaning depends on it.
                    ' Empty keys, the "id" entry and names that U_Get_Control_Info cannot decode
                    ' are skipped.
                    For i As Integer = 0 To PostData.Count - 1
                        name = PostData.GetKey(i)
                        value = PostData(name).Trim
                        If StringIsNullOrEmpty(name) Then Continue For
                        If (name.Trim = "id") Then Continue For
                        Dim inf = U_Get_Control_Info(name.Trim)
                        If (inf.Decoded) Then
                            Select Case inf.Name_or_ID
                                Case "Network"
                                    'NEW: We will no longer set zStart here.  It is never needed.
                                    'MOD!!!
                                    If (dNetwork Is Nothing) OrElse (dNetwork.HomeID <> value.Trim) Then
                                        ' The posted value is an eight-character home ID in the v3
                                        ' form, not the four-byte raw form. It triggers a new
                                        ' lookup only when it differs from the current network's
                                        ' HomeID. An empty value or one of any other length, such
                                        ' as seven characters, keeps the network found from the
                                        ' stored raw ID.
                                        If Not String.IsNullOrEmpty(value.Trim) AndAlso (value.Trim.Length = 8) Then

                                            dNetwork = Nothing
                                            Try

                                                ' A failed lookup leaves dNetwork as Nothing. The
                                                ' raw home ID in evZ is then left as stored, and
                                                ' scene selections in the second pass are ignored.
                                                dNetwork = DM.Network_Get_30(value.Trim) ' v3 home ID, not raw home ID
                                            Catch ex As Exception
                                                dNetwork = Nothing
                                            End Try

                                        End If
                                    End If
                            End Select
                        End If
                    Next
                End If
            End If

            'MOD -- SESSION1
            'N/A -- Returned in multi-return object

            If (dNetwork IsNot Nothing) Then evZ.ZA_HomeIDRaw = dNetwork.HomeIDRaw

            ' The second pass applies each decoded control to evZ in the order the keys were
            ' posted. When two controls write the same field, the one posted later wins.
            If PostData IsNot Nothing Then
                If PostData.Count > 0 Then
                    For i As Integer = 0 To PostData.Count - 1
                        name = PostData.GetKey(i)
                        value = PostData(name).Trim
                        If StringIsNullOrEmpty(name) Then Continue For
                        If (name.Trim = "id") Then Continue For

                        Dim inf = U_Get_Control_Info(name.Trim)

                        If (inf.Decoded) Then

                            Select Case inf.Name_or_ID

                                ' The HSWX200 controls share one pattern: parse as Int32, fall
                                ' back to 0 on any parse error, and store with no range check. For
                                ' example "abc" or an empty value stores 0.
                                Case "HSWX200Device"
                                    Dim ID As Integer
                                    Try
                                        ID = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        ID = 0
                                    End Try
                                    evZ.ZA_ref = ID
                                ' This control and HSWX200StatusColor both write ZA_HSWX200_Color,
                                ' so if both are posted only the later key's value remains.
                                Case "HSWX200DimmerColor"

                                    Dim coLoR As Integer
                                    Try
                                        coLoR = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        coLoR = 0
                                    End Try

                                    evZ.ZA_HSWX200_Color = coLoR

                                Case "HSWX200DisplayMode"
                                    Dim mode As Integer
                                    Try
                                        mode = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        mode = 0
                                    End Try
                                    evZ.ZA_HSWX200_Mode = mode

                                Case "HSWX200LedNumber"
                                    Dim myNumber As Integer
                                    Try
                                        myNumber = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        myNumber = 0
                                    End Try

                                    evZ.ZA_HSWX200_LedNumber = myNumber

                                Case "HSWX200StatusColor"
                                    Dim coLoR As Integer
                                    Try
                                        coLoR = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        coLoR = 0
                                    End Try
                                    evZ.ZA_HSWX200_Color = coLoR

                                Case "HSWX200StatusBlink"
                                    Dim blinkEnable As Integer
                                    Try
                                        blinkEnable = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        blinkEnable = 0
                                    End Try
                                    evZ.ZA_HSWX200_BlinkEnable = blinkEnable

                                Case "HSWX200ActionType"
                                    Dim action As Integer
                                    Try
                                        action = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        action = 0
                                    End Try
                                    evZ.ZA_HSWX200_ActionType = action

                                ' A parse failure gives -1. Only a number defined in
                                ' ZWave_EventAction_Type changes the subtype, so an unknown number
                                ' keeps the existing subtype and triggers no reset.
                                Case "ZWAType"
                                    ' Handle the ZWA Type
                                    Dim existingType As Integer = evZ.ZA_subtype
                                    Dim iType As Integer
                                    Try
                                        iType = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        iType = -1
                                    End Try
                                    If [System].Enum.IsDefined(GetType(ZW_ConstantsEnums.ZWave_EventAction_Type), iType) Then
                                        evZ.ZA_subtype = CType(iType, ZW_ConstantsEnums.ZWave_EventAction_Type)
                                    End If

                                    ' When the subtype really changes, the generic fields go back
                                    ' to -1 or empty so values picked for the previous type are
                                    ' not carried over. The reset happens when this key is
                                    ' reached, so fields set by keys posted earlier in the same
                                    ' collection are cleared, while those set by later keys
                                    ' survive.
                                    If (evZ.ZA_subtype <> existingType) Then
                                        ' Reset common action vars
                                        evZ.ZA_int = -1
                                        evZ.ZA_Level = -1
                                        evZ.ZA_ref = -1
                                        evZ.ZA_string = ""

                                        ' Need to reset locations here
                                        evZ.Location1 = ""
                                        evZ.Location2 = ""

                                    End If

                                Case "Location1"

                                    ' The value was already trimmed above; this check only keeps
                                    ' the Location text from being Nothing.
                                    If value Is Nothing Then value = ""

                                    evZ.Location1 = value


                                Case "Location2"

                                    If value Is Nothing Then value = ""

                                    evZ.Location2 = value


                                ' The posted value is used as a key into the network's colMD
                                ' collection and cast to MEEAScenes. A missing key or an entry of
                                ' another type throws and is treated as no scene. Without a
                                ' network the control is skipped entirely.
                                Case "ZWSceneSelect"
                                    ' Handle the Scene Select

                                    If (dNetwork Is Nothing) Then Continue For
                                    Dim dScene As MEEAScenes = Nothing
                                    Try
                                        dScene = CType(dNetwork.colMD(value.Trim), MEEAScenes)
                                    Catch ex As Exception
                                        dScene = Nothing
                                    End Try

                                    If (dScene IsNot Nothing) Then

                                        ' ZA_ref is cleared first. Manual and SavedHSDevice scenes
                                        ' then supply a device reference, scene ID and scene text.
                                        ' Aspire and Standalone scenes supply only the ID and
                                        ' text, so ZA_ref stays -1. Any other scene type changes
                                        ' nothing except ZA_ref.
                                        evZ.ZA_ref = -1
                                        If dScene.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Manual Or (dScene.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice) Then
                                            evZ.ZA_ref = dScene.dvRef
                                            evZ.ZA_int = dScene.SceneID
                                            evZ.ZA_string = dScene.dvScene

                                        ElseIf (dScene.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire Or dScene.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone) Then
                                            evZ.ZA_int = dScene.SceneID
                                            evZ.ZA_string = dScene.dvScene
                                        End If
                                    End If

                                ' ListRoot is neither a local nor a field of evZ, so it is not
                                ' saved in the action data. Each post that contains this key flips
                                ' it.
                                Case "ListRoot"
                                    ListRoot = Not ListRoot

                                ' Non-numeric input becomes -1. The reference is stored only when
                                ' it is positive and hs.DeviceExistsRef(x) returns True; otherwise
                                ' ZA_ref keeps its previous value.
                                Case "PollNodeRoot", "PollNodeKid"

                                    Dim x As Integer
                                    Try
                                        x = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        x = -1
                                    End Try
                                    If (x > 0) Then

                                        If (hs.DeviceExistsRef(x)) Then
                                            evZ.ZA_ref = x

                                        End If
                                    End If

                                ' Only text that Boolean.TryParse accepts, such as "True" or
                                ' "false" in any case, changes the flag. Any other text keeps the
                                ' stored setting.
                                Case "SuspendPollClear"

                                    Dim Y As Boolean = evZ.ZA_SuspendPollClear
                                    Try
                                        Dim newBoolean As Boolean
                                        If (Boolean.TryParse(value.Trim, newBoolean)) Then
                                            If (newBoolean <> Y) Then
                                                evZ.ZA_SuspendPollClear = newBoolean
                                            End If
                                        End If

                                    Catch ex As Exception

                                    End Try

                                ' The same positive-and-exists rule as the poll controls decides
                                ' ZA_ref. For IndDevice, the scene-button lookup below runs for
                                ' any positive number, even when the existence check did not set
                                ' ZA_ref.
                                Case "IndDevice", "MeterDevice", "UserDevice", "ConfigParamDevice", "SimpleAVDevice"

                                    Dim x As Integer
                                    Try
                                        x = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        x = -1
                                    End Try
                                    If (x > 0) Then
                                        If (hs.DeviceExistsRef(x)) Then

                                            evZ.ZA_ref = x
                                        End If

                                        If inf.Name_or_ID = "IndDevice" Then
                                            ' handle scene/association group special case of dev select
                                            Dim dummy_dev As clsZWaveDevice = Nothing
                                            Try
                                                ' Any exception from Device_Get is treated as no
                                                ' device, so the button number is simply not copied.
                                                dummy_dev = DM.Device_Get(x)

                                            Catch ex As Exception
                                                dummy_dev = Nothing
                                            End Try
                                            ' For a scene controller button, its Scene_Button
                                            ' number goes into ZA_int alongside the device
                                            ' reference. Other devices leave ZA_int as it was.
                                            If (dummy_dev IsNot Nothing) AndAlso clsZwave.IsSceneControllerButton(dummy_dev) Then
                                                If (dummy_dev.ZWData IsNot Nothing) Then
                                                    evZ.ZA_int = dummy_dev.ZWData.Scene_Button

                                                End If
                                            End If
                                        End If
                                    End If

                                ' Unparseable text leaves ZA_Meter_Rate unchanged rather than
                                ' resetting it. For example "1.5" stores 1.5, while "abc" keeps
                                ' the old rate.
                                Case "MeterRate"

                                    Dim bError As Boolean = False
                                    Dim num As Single
                                    Try
                                        num = Convert.ToSingle(value.Trim)
                                    Catch ex As Exception
                                        bError = True

                                    End Try
                                    If (bError = False) Then evZ.ZA_Meter_Rate = num

                                ' A parse failure gives -1, so any non-negative number, including
                                ' 0, sets ZA_int and anything else keeps the previous value.
                                Case "Button"
                                    Dim num As Integer = 0
                                    Try
                                        num = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        num = -1
                                    End Try
                                    If (num >= 0) Then evZ.ZA_int = num

                                ' Only a strictly positive amount sets ZA_Level, so 0, negatives
                                ' and bad text keep the old level.
                                Case "IndAmount"
                                    Dim num As Integer = 0
                                    Try
                                        num = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        num = -1
                                    End Try
                                    If (num > 0) Then evZ.ZA_Level = num

                                ' Convert.ToByte accepts only 0 to 255 and throws otherwise, and
                                ' 99 works as the "no key" marker. So "12" sets ZA_Level to 12,
                                ' while "300", "x" and "99" itself all leave it unchanged.
                                Case "SimpleAVKey"
                                    Dim num As Byte = 99
                                    Try
                                        num = Convert.ToByte(value.Trim)
                                    Catch ex As Exception
                                        num = 99
                                    End Try
                                    If (num <> 99) Then evZ.ZA_Level = num


                                ' Only modes 1 to 3 are accepted. Any other number, or unparseable
                                ' text, writes -1 and clears whatever mode was stored before.
                                Case "ProtectionMode"
                                    Dim num As Integer = 0
                                    Try
                                        num = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        num = -1
                                    End Try
                                    If (num >= 1) And (num <= 3) Then

                                        evZ.ZA_int = num
                                    Else
                                        evZ.ZA_int = -1
                                    End If


                                ' Any non-negative command number is stored. Negative or
                                ' unparseable input writes -1 instead of keeping the old value.
                                Case "SimpleAVCommand"
                                    Dim num As Integer = 0
                                    Try
                                        num = Convert.ToInt32(value.Trim)
                                    Catch ex As Exception
                                        num = -1
                                    End Try
                                    If (num >= 0) Then

                                        evZ.ZA_int = num
                                    Else
                                        evZ.ZA_int = -1
                                    End If

                                ' Always stored. A parse failure or a number outside the byte
                                ' range stores 0.
                                Case "ConfigSetParm"
                                    Dim num As Byte = 0
                                    Try
                                        num = Convert.ToByte(value.Trim)
                                    Catch ex As Exception
                                        num = 0
                                    End Try
                                    evZ.ZA_Config_Parm = num

                                ' A blank field leaves the size and its Set flag untouched. Any
                                ' non-blank text marks the size as set, even if parsing fails: "4"
                                ' stores 4, and "x" stores 0, with the flag True in both cases.
                                Case "ConfigSetSize"
                                    Dim num As Byte = 0
                                    If (Not String.IsNullOrEmpty(value.Trim)) Then
                                        Try
                                            num = Convert.ToByte(value.Trim)
                                        Catch ex As Exception
                                            num = 0
                                        End Try
                                        evZ.ZA_Config_Size = num
                                        evZ.ZA_Config_Size_Set = True
                                    End If
                                ' Same rule as the size, but a parse failure stores -1. For
                                ' example "-5" stores -5 and "x" stores -1, both with
                                ' ZA_Config_Value_Set True.
                                Case "ConfigSetVal"
                                    Dim num As Integer = 0
                                    If (Not String.IsNullOrEmpty(value.Trim)) Then
                                        Try
                                            num = Convert.ToInt32(value.Trim)
                                        Catch ex As Exception
                                            num = -1
                                        End Try
                                        evZ.ZA_Config_Value = num
                                        evZ.ZA_Config_Value_Set = True
                                    End If
                                ' A location is stored only when it is 1 to 255. Zero,
                                ' out-of-range numbers and bad text keep the old ZA_int.
                                Case "UserCodeLocation"
                                    Dim num As Byte = 0
                                    Try
                                        num = Convert.ToByte(value.Trim)
                                    Catch ex As Exception
                                        num = 0
                                    End Try
                                    If (num > 0) Then
                                        evZ.ZA_int = num
                                    End If
                                ' The user code needs ZA_ref to name a device that Device_Get
                                ' returns. That reference comes from a device control posted
                                ' earlier or from the stored action. If a subtype change earlier
                                ' in this post reset ZA_ref to -1, the code is ignored.
                                Case "UserCode"
                                    zwDev = Nothing
                                    If (evZ.ZA_ref > 0) Then
                                        Try
                                            zwDev = DM.Device_Get(evZ.ZA_ref)
                                        Catch ex As Exception
                                            zwDev = Nothing
                                        End Try
                                    End If
                                    ' A code must be longer than three characters. ASCII.GetBytes
                                    ' turns any non-ASCII character into '?', which the digit
                                    ' check then rejects.
                                    If value IsNot Nothing AndAlso (value.Length > 3) AndAlso (zwDev IsNot Nothing) Then
                                        Dim testBytes() As Byte = Nothing
                                        testBytes = ASCII.GetBytes(value)
                                        Dim tx_chars() As Char = Nothing
                                        tx_chars = ASCII.GetChars(testBytes)
                                        If (tx_chars IsNot Nothing) AndAlso (tx_chars.Length > 3) Then

                                            Dim badChar As Boolean = False
                                            ' Every character must be a digit '0' to '9' (codes 48
                                            ' to 57). For example "1234" passes, while "12a4" or
                                            ' "12 4" leaves the previously stored code in place.
                                            For n As Integer = 0 To tx_chars.Length - 1
                                                If AscW(tx_chars(n)) < 48 Then
                                                    badChar = True
                                                    Exit For
                                                End If
                                                If AscW(tx_chars(n)) > 57 Then
                                                    badChar = True
                                                    Exit For
                                                End If
                                            Next
                                            If badChar = False Then
                                                Dim bhh As Byte() = Nothing
                                                bhh = testBytes
                                                If bhh IsNot Nothing AndAlso (bhh.Length > 0) Then
                                                    ' The code is stored as its ASCII digit bytes, not
                                                    ' as a number, so "1234" is kept as the bytes 49,
                                                    ' 50, 51, 52.
                                                    evZ.ZA_UserCode = bhh
                                                End If
                                            End If

                                        End If
                                    End If
                            End Select

                        End If

                    Next

                End If
            End If

            ' Passes the final subtype back so the host sees the type chosen in this post, not the
            ' one loaded.
            ret.TrigActInfo.SubTANumber = evZ.ZA_subtype

            data = Nothing
            Try

                ' If SerializeObject returns False or throws, DataOut keeps the original bytes and
                ' sResult carries the error text, so the previously saved action is not replaced.
                If (Not SerializeObject(evZ, data)) Then

                    LogError("Serialization of the event action failed! ", Nothing, "")
                    ret.sResult = "Error, Serialization Failed."
                Else
                    ret.DataOut = data

                End If

            Catch ex As Exception

                LogError("Serialization of the event action failed, error= " & ex.Message, Nothing, "")
                ret.sResult = "Error, Serialization Failed. Ex=" & ex.Message

            End Try

        Catch ex As Exception
            ' Any exception in the processing above ends here with the original DataOut and an
            ' error text.
            ret.sResult = "ERROR, Exception in Action UI of Z-Wave: " & ex.Message
            Return ret

        End Try

        ' Return invalid will prevent the event from saving.



        If ret.sResult Is Nothing Then ret.sResult = ""
        ' An empty sResult tells the caller that processing succeeded and that DataOut holds the
        ' new action.
        Return ret
    End Function

#End Region
End Class
End Namespace
