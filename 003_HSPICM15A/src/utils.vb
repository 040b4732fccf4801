' Shared helpers for the CM15A plug-in: enums for commands, logging, device and button types, and
' reflection helpers that turn enum constants into number strings or display text. PEDAdd and
' PEDGet store values in a device's PlugExtraData by name, using SerializeObject and
' DeSerializeObject to convert them to and from BinaryFormatter byte arrays. Log, RegisterWebPage,
' InitHSDevice, ClearControls and AddButtons all go through the shared hs and callback references
' and the Instance string. RegisterCallback can set those references, and Log writes nothing while
' hs is still Nothing.
Imports System.Xml.Serialization
Imports HomeSeerAPI
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel
Imports Scheduler

Public Module utils

    Public Enum eDimType
        Relative = 0
        Absolute = 1
        AbsoluteBright = 2
    End Enum

    ''' <summary>
    ''' The Description attributes supply the display text returned by Description(); the numeric
    ''' values are what ToObject and ToText report.
    ''' </summary>
    Public Enum eCommandSend
        <Description("On")> ön = 2
        <Description("Off")> öff = 3
        <Description("Dim By")> dïm = 4
        <Description("Brighten By")> bright = 5
        <Description("Set To")> absolute = 8
    End Enum

    ''' <summary>
    ''' Shares values 2 to 5 with eCommandSend and adds 0 and 1 for the all-units commands.
    ''' </summary>
    Public Enum eCommandReceive
        <Description("All Units Off")> allunitsoff = 0
        <Description("All Units On")> alllightson = 1
        <Description("On")> ön = 2
        <Description("Off")> öff = 3
        <Description("Dim")> dïm = 4
        <Description("Brighten")> bright = 5
    End Enum

    ''' <summary>
    ''' Log turns each level into a different log type: "CM15A", "CM15A DEBUG" or "CM15A ERROR".
    ''' </summary>
    Public Enum LogLevel As Integer
        Normal = 1
        Debug = 2
        Err = 3
    End Enum

    Public Enum MessageType
        Normal = 0
        Warning = 1
        Error_ = 2
    End Enum

    Public Structure pair


        ''' <summary>
        ''' Name of the device
        ''' </summary>
        Public name As String

        ''' <summary>
        ''' Value of the device
        ''' </summary>
        Public value As String


    End Structure


    Public Enum eDeviceType As Integer
        Appliance = 0
        Standard_Dim = 1
        PreSet = 2
        Extended = 3
        Switch = 4
    End Enum

    Public Enum eButtonType As Integer
        OnOff = 0
        DimBright = 1
        Slider = 2
        Status = 3
    End Enum

    ''' <summary>
    ''' Finds the enum field by its name, reads its value and returns it as a decimal string, e.g.
    ''' eCommandSend.absolute gives "8". A value that has no named constant makes GetField return
    ''' Nothing; the exception is swallowed and the function returns Nothing.
    ''' </summary>
    Public Function ToObject(ByVal EnumConstant As [Enum]) As Object
        Dim s As String
        Dim obj As Reflection.FieldInfo

        Try
            obj = EnumConstant.GetType().GetField(EnumConstant.ToString())
            s = Convert.ToInt32(obj.GetValue(EnumConstant)).ToString()
            Return s
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Gives the same result as ToObject, but typed as String, e.g. LogLevel.Err gives "3".
    ''' </summary>
    Public Function ToText(ByVal EnumConstant As [Enum]) As String
        Dim s As String
        Dim obj As Reflection.FieldInfo

        Try
            obj = EnumConstant.GetType().GetField(EnumConstant.ToString())
            s = Convert.ToInt32(obj.GetValue(EnumConstant)).ToString()
            Return s
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Prefers the DescriptionAttribute text, so eCommandReceive.allunitsoff gives "All Units Off".
    ''' Without the attribute the constant's name is used with underscores turned into spaces, so
    ''' MessageType.Error_ gives "Error " with a trailing space. An unnamed value returns Nothing.
    ''' </summary>
    Function Description(ByVal EnumConstant As [Enum]) As String
        Dim s As String
        Dim oField As Reflection.FieldInfo

        Try
            oField = EnumConstant.GetType().GetField(EnumConstant.ToString())

            Dim attr() As System.ComponentModel.DescriptionAttribute = _
                oField.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), _
                False)

            If attr.Length > 0 Then
                s = attr(0).Description
                Return s
            Else
                Dim sTemp As String = EnumConstant.ToString
                sTemp = sTemp.Replace("_", " ")
                s = sTemp
                Return s
            End If
        Catch

        End Try
    End Function

    ''' <summary>
    ''' PED is ByRef, so a caller passing Nothing gets back the newly created container.
    ''' </summary>
    Public Sub PEDAdd(ByRef PED As PlugExtraData.clsPlugExtraData, ByVal PEDName As String, ByVal PEDValue As Object)
        Dim bteTmp() As Byte = Nothing

        If PED Is Nothing Then ' Make sure the PED is initialized
            PED = New PlugExtraData.clsPlugExtraData
        End If

        ' When PEDValue is Nothing, SerializeObject returns False and bteTmp stays Nothing, and
        ' that Nothing is still stored under the name.
        SerializeObject(PEDValue, bteTmp)
        ' When AddNamed returns False, any entry under that name is removed and the add is tried
        ' again, so repeated calls leave the latest value stored.
        If PED.AddNamed(PEDName, bteTmp) = False Then
            PED.RemoveNamed(PEDName)
            PED.AddNamed(PEDName, bteTmp)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when no bytes are stored under the name. Otherwise it returns the
    ''' deserialized object, whose type is whatever was stored.
    ''' </summary>
    Public Function PEDGet(ByRef PED As PlugExtraData.clsPlugExtraData, ByVal PEDName As String) As Object
        ' A placeholder is needed because DeSerializeObject refuses a Nothing target. For a stored
        ' empty array that refusal comes first, and this bare Object is returned as is.
        Dim obj1 As Object = New Object()
        Dim bteTmp() As Byte

        bteTmp = PED.GetNamed(PEDName)
        If bteTmp Is Nothing Then
            Return Nothing
        End If
        DeSerializeObject(bteTmp, obj1)

        Return obj1
    End Function

    ''' <summary>
    ''' Serializes the whole object graph into memory with BinaryFormatter and returns the bytes
    ''' through bteOut. On failure the error is logged, False is returned and bteOut keeps its
    ''' previous contents.
    ''' </summary>
    Public Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False

        Dim fmt As New BinaryFormatter
        Dim ms As New IO.MemoryStream

        Try
            fmt.Serialize(ms, ObjIn)
            ReDim bteOut(ms.Length - 1)
            bteOut = ms.ToArray
            SerializeObject = True
        Catch objException As Exception
            Log("CM15A Error: Serializing object " & ObjIn.ToString & " :" & objException.Message, LogLevel.Err)
            SerializeObject = False
        End Try
    End Function

    ''' <summary>
    ''' Needs a non-empty byte array and a non-Nothing ObjOut, and returns False otherwise. ObjOut
    ''' is replaced by the deserialized object as stored; it is not converted to ObjOut's original
    ''' type.
    ''' </summary>
    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing Then Return False

        If bteIn.Length < 1 Then Return False

        If ObjOut Is Nothing Then Return False

        Dim fmt As New BinaryFormatter
        Dim ms As IO.MemoryStream
        Dim objTemp As Object
        Dim objType As System.Type

        Try
            objType = ObjOut.GetType
            ' ObjOut is cleared before deserializing, so any failure inside the Try leaves the
            ' caller's variable Nothing.
            ObjOut = Nothing
            ms = New IO.MemoryStream(bteIn)
            objTemp = fmt.Deserialize(ms)
            If objTemp Is Nothing Then Return False
            Dim objType2 As System.Type = objTemp.GetType
            ObjOut = objTemp
            If ObjOut Is Nothing Then ' Then bteIn isn't the same type that is initialized in objOut.
                Return False
            Else
                DeSerializeObject = True
            End If
        Catch ex As InvalidCastException
            DeSerializeObject = False
        Catch objException As Exception
            Log("CM15A Error: DeSerializing object: " & objException.Message, LogLevel.Err)
            DeSerializeObject = False
        End Try
    End Function

    ''' <summary>
    ''' Geths is called late-bound on an Object, so frm only needs to expose a member with that name
    ''' at run time. A Nothing result shows a message box, and InterfaceVersion is then not updated.
    ''' </summary>
    Public Sub RegisterCallback(ByRef frm As Object)
        callback = frm
        hs = frm.Geths
        If hs Is Nothing Then
            MsgBox("Unable to access HS interface", vbCritical)
        Else
            Log("Register callback completed", LogLevel.Debug)
            InterfaceVersion = hs.InterfaceVersion
        End If
    End Sub

    ''' <summary>
    ''' Link text defaults to the link with underscores turned into spaces, and the title defaults
    ''' to the link text. Instance is appended to both: link "CM15A_Config" with Instance "2" shows
    ''' as "CM15A Config2". Any failure is logged rather than raised.
    ''' </summary>
    Public Sub RegisterWebPage(ByVal link As String, Optional ByVal linktext As String = "", Optional ByVal page_title As String = "")
        Try
            Dim wpd As WebPageDesc
            hs.RegisterPage(link, "CM15A", Instance)
            If linktext = "" Then linktext = link
            linktext = linktext.Replace("_", " ")
            If page_title = "" Then page_title = linktext
            wpd = New WebPageDesc
            wpd.plugInName = "CM15A"
            wpd.link = link
            wpd.linktext = linktext & Instance
            wpd.page_title = page_title & Instance
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Log("Error - Registering Web Links: " & ex.Message, LogLevel.Err)
        End Try

    End Sub

    ''' <summary>
    ''' Exceptions from WriteLog are swallowed, so logging can never stop the caller. A level
    ''' outside the three defined ones writes nothing.
    ''' </summary>
    Public Sub Log(ByVal Message As String, Optional ByVal Log_Level As LogLevel = LogLevel.Normal)
        Try
            If hs IsNot Nothing Then
                If Log_Level = LogLevel.Normal Then If hs IsNot Nothing Then hs.WriteLog("CM15A", Message)
                If Log_Level = LogLevel.Debug Then hs.WriteLog("CM15A DEBUG", Message)
                If Log_Level = LogLevel.Err Then hs.WriteLog("CM15A ERROR", Message)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Maps each byte to one character via Chr, e.g. {72, 105} gives "Hi".
    ''' </summary>
    Public Function ByteArrayToString(ByVal byte_arr() As Byte) As String
        Dim s As String
        s = ""
        For x As Integer = 0 To byte_arr.Length - 1
            s = s & Chr(byte_arr(x))
        Next
        Return s
    End Function

    ''' <summary>
    ''' Forward slashes become backslashes first, then one pass collapses doubled backslashes:
    ''' "a//b" becomes "a\\b" and then "a\b". Because Replace does a single non-overlapping pass,
    ''' "\\\" only shrinks to "\\".
    ''' </summary>
    Function FixPath(ByVal fpath As String) As String
        fpath = fpath.Replace("/", "\")
        fpath = fpath.Replace("\\", "\")
        Return fpath
    End Function

    ''' <summary>
    ''' Prepares a device for this interface. A blank address becomes "HOME". The device type,
    ''' interface name and instance are set, the last-change time is set to now, values are shown,
    ''' logging is turned off, and status support is disabled. dv is updated in place through the hs
    ''' calls.
    ''' </summary>
    Public Sub InitHSDevice(ByRef dv As Scheduler.Classes.DeviceClass, Optional ByVal eDeviceType As Integer = 1)
        Dim objCustomVoice As Object = Nothing
        Dim DT As DeviceTypeInfo_m.DeviceTypeInfo
        If dv.Address(hs) = "" Then
            dv.Address(hs) = "HOME"
        End If

        dv.Device_Type_String(hs) = "X15" ' Light module

        DT = New DeviceTypeInfo_m.DeviceTypeInfo
        DT.Device_Type = 4

        dv.DeviceType_Set(hs) = DT

        dv.Interface(hs) = "CM15A"
        dv.InterfaceInstance(hs) = Instance
        dv.Last_Change(hs) = Now
        dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
        dv.MISC_Set(hs, Enums.dvMISC.NO_LOG)
        dv.Status_Support(hs) = False
    End Sub

    ''' <summary>
    ''' Always removes every value/status pair, and removes graphic pairs only when ClearGraphics is
    ''' True, so existing images can be kept.
    ''' </summary>
    Public Sub ClearControls(ByVal ref As Integer, Optional ByVal ClearGraphics As Boolean = False)
        hs.DeviceVSP_ClearAll(ref, True)
        If ClearGraphics Then hs.DeviceVGP_ClearAll(ref, True)
    End Sub

    ''' <summary>
    ''' Adds value/status pairs (and, for OnOff, graphics) to the device identified by ref. Pairs
    ''' already on the device are not removed here, so callers that rebuild controls need
    ''' ClearControls first to avoid duplicates.
    ''' </summary>
    Public Sub AddButtons(ByVal ref As Integer, Optional ByVal Type As eButtonType = eButtonType.OnOff)
        Dim VGP As VSVGPairs.VGPair = Nothing
        Dim VSP As VSVGPairs.VSPair

        Select Case Type
            ' Value 0 is Off and 100 is On; both show as buttons in row 1, column 1, and each
            ' value gets a matching status image.
            Case eButtonType.OnOff

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.ControlUse = ePairControlUse._Off
                VSP.Value = 0
                VSP.Status = "Off"
                VSP.Render = Enums.CAPIControlType.Button
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 1
                hs.DeviceVSP_AddPair(ref, VSP)

                VGP = New VSVGPairs.VGPair
                VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGP.Set_Value = 0
                VGP.Graphic = "/images/HomeSeer/status/off.gif"
                hs.DeviceVGP_AddPair(ref, VGP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.ControlUse = ePairControlUse._On
                VSP.Value = 100
                VSP.Status = "On"
                VSP.Render = Enums.CAPIControlType.Button
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 1
                hs.DeviceVSP_AddPair(ref, VSP)

                VGP = New VSVGPairs.VGPair
                VGP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VGP.Set_Value = 100
                VGP.Graphic = "/images/HomeSeer/status/on.gif"
                hs.DeviceVGP_AddPair(ref, VGP)

            Case eButtonType.DimBright

                ' These six pairs are control-only and share row 1, column 2 with
                ' Single_Text_from_List rendering, so they appear as one drop-down whose entries
                ' send values 0, 4, 5, 9, 8 and 7.
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 0
                VSP.Status = "Auto"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 4
                VSP.Status = "Dim"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 5
                VSP.Status = "Brighten"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 9
                VSP.Status = "Abs Dim"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 8
                VSP.Status = "Abs Bright"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Control)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.Value = 7
                VSP.Status = "Set To"
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 2
                VSP.Render = Enums.CAPIControlType.Single_Text_from_List
                hs.DeviceVSP_AddPair(ref, VSP)

            ' A single range pair covers values 1 to 99, with status text built from the prefix
            ' and suffix, e.g. 45 shows "Level 45%". No graphics are added for this case.
            Case eButtonType.Slider
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Both)
                VSP.PairType = VSVGPairs.VSVGPairType.Range
                VSP.ControlUse = ePairControlUse._Dim
                VSP.RangeStart = 1
                VSP.RangeEnd = 99
                VSP.RangeStatusPrefix = "Level "
                VSP.RangeStatusSuffix = "%"
                VSP.Value = 2
                VSP.Render_Location.Row = 1
                VSP.Render_Location.Column = 1
                VSP.Render = Enums.CAPIControlType.ValuesRangeSlider
                hs.DeviceVSP_AddPair(ref, VSP)
            ' Status-only pairs with no render type: 0 reads "Off" and 100 reads "On", so the
            ' device reports state without offering controls.
            Case eButtonType.Status
                VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.ControlUse = ePairControlUse._Off
                VSP.Value = 0
                VSP.Status = "Off"
                hs.DeviceVSP_AddPair(ref, VSP)

                VSP = New VSVGPairs.VSPair(ePairStatusControl.Status)
                VSP.PairType = VSVGPairs.VSVGPairType.SingleValue
                VSP.ControlUse = ePairControlUse._On
                VSP.Value = 100
                VSP.Status = "On"
                hs.DeviceVSP_AddPair(ref, VSP)
        End Select
    End Sub
End Module
