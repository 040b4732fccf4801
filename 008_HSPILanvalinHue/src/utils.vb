Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Logging, device set-up, plug extra data, serialization and page registration helpers.
''' </summary>
Public Module utils

    Public Enum LogLevel
        _Error = 1
        Warning = 2
        Normal = 3
        Debug = 4
        Verbose = 5
    End Enum

    ''' <summary>
    ''' Normal, warning and error messages go to the HomeSeer log; every message passed by the
    ''' trace switch goes to the trace listeners set up in SetTraceOptions.
    ''' </summary>
    Public Sub Log(ByVal msg As String, ByVal level As LogLevel)
        ' Frame 1 is the method that called Log, so each trace line names the caller rather than
        ' Log itself.
        Dim caller As String = New StackFrame(1).GetMethod().Name
        ' Only levels 1 to 3 (_Error, Warning, Normal) reach the HomeSeer log, and only once hs is
        ' set; before that, messages can only reach the trace.
        If level <= LogLevel.Normal AndAlso hs IsNot Nothing Then
            ' The log type is the interface name plus " Error" or " Warning", and errors are
            ' written in red while all other levels use LOGCOLOR1.
            hs.WriteLogEx(IFACE_NAME & If(level = LogLevel._Error, " Error", If(level = LogLevel.Warning, " Warning", "")), msg, If(level = LogLevel._Error, "#FF0000", LOGCOLOR1))
        End If
        ' Debug and Verbose both map to 4, so the switch level read as an integer must be at least
        ' 4 to pass either; for example, a switch level of 3 traces only _Error, Warning and
        ' Normal.
        If CInt(TrSwitchAll.Level) >= Math.Min(CInt(level), 4) Then Trace.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & level.ToString & " " & caller & ": " & msg)
    End Sub

    Public Function GetExceptionInfo(ByVal ex As Exception) As String
        Return ex.GetType.Name & ": " & ex.Message & vbCrLf & ex.StackTrace
    End Function

    ''' <summary>
    ''' Lists the public fields and properties of an object, one "name = value" a line.
    ''' </summary>
    Public Function DisplayObjectInfo(ByVal o As Object) As String
        If o Is Nothing Then Return "Nothing"
        Dim sb As New Text.StringBuilder(o.GetType.Name & vbCrLf)
        For Each f In o.GetType.GetFields()
            sb.AppendLine(f.Name & " = " & Convert.ToString(f.GetValue(o)))
        Next
        For Each p In o.GetType.GetProperties()
            ' Indexed properties are skipped because GetValue without index arguments would throw
            ' for them.
            If p.GetIndexParameters.Length > 0 Then Continue For
            ' A getter that throws is left out of the listing instead of ending it.
            Try
                sb.AppendLine(p.Name & " = " & Convert.ToString(p.GetValue(o)))
            Catch ex As Exception
            End Try
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' PED is ByRef so that a Nothing container is replaced by a new one the caller keeps. If
    ''' serialization fails, for example for a Nothing value, bteTmp stays Nothing and that is what
    ''' gets stored.
    ''' </summary>
    Public Sub PEDAdd(ByRef PED As clsPlugExtraData, ByVal PEDName As String, ByVal PEDValue As Object)
        Dim bteTmp() As Byte = Nothing
        If PED Is Nothing Then PED = New clsPlugExtraData
        SerializeObject(PEDValue, bteTmp)
        ' When AddNamed refuses an existing name, the entry is removed and added again, so a later
        ' value overwrites an earlier one.
        If Not PED.AddNamed(PEDName, bteTmp) Then
            PED.RemoveNamed(PEDName)
            PED.AddNamed(PEDName, bteTmp)
        End If
    End Sub

    Public Function PEDGet(ByRef PED As clsPlugExtraData, ByVal PEDName As String) As Object
        ' If DeSerializeObject fails it leaves obj untouched, so the caller gets this plain Object
        ' rather than Nothing.
        Dim obj As Object = New Object
        If PED Is Nothing Then Return Nothing
        Dim bteTmp() As Byte = PED.GetNamed(PEDName)
        If bteTmp Is Nothing Then Return Nothing
        DeSerializeObject(bteTmp, obj)
        Return obj
    End Function

    ''' <summary>
    ''' Returns False without touching bteOut when ObjIn is Nothing; BinaryFormatter also throws for
    ''' types not marked serializable, which is logged and gives False.
    ''' </summary>
    Public Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False
        Try
            Dim ms As New IO.MemoryStream
            Call New BinaryFormatter().Serialize(ms, ObjIn)
            bteOut = ms.ToArray
            Return True
        Catch ex As Exception
            Log("Serializing object " & ObjIn.ToString & ": " & ex.Message, LogLevel._Error)
            Return False
        End Try
    End Function

    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        ' Nothing or zero-length input gives False and leaves ObjOut as it was.
        If bteIn Is Nothing OrElse bteIn.Length < 1 Then Return False
        Try
            ObjOut = New BinaryFormatter().Deserialize(New IO.MemoryStream(bteIn))
            Return True
        Catch ex As Exception
            Log("Deserializing object: " & ex.Message, LogLevel._Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives a new device its name, its place under this plug-in and its device type.
    ''' </summary>
    Public Sub InitHSDevice(ByRef dv As Scheduler.Classes.DeviceClass, ByVal Name As String, ByVal type As Integer)
        ' Every DeviceClass property here takes hs as its first argument.
        dv.Name(hs) = Name
        dv.Location(hs) = IFACE_NAME
        dv.Location2(hs) = IFACE_NAME
        dv.Interface(hs) = IFACE_NAME
        ' Instance ties the device to this plug-in instance, so several instances keep their
        ' devices apart.
        dv.InterfaceInstance(hs) = Instance
        Dim DT As New DeviceTypeInfo_m.DeviceTypeInfo
        ' Only Device_SubType is filled in; the other DeviceTypeInfo fields keep their defaults.
        DT.Device_SubType = type
        dv.DeviceType_Set(hs) = DT
        dv.Status_Support(hs) = True
        dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
    End Sub

    Public Sub RegisterWebPage(ByVal link As String, Optional linktext As String = "", Optional page_title As String = "")
        Dim wpd As New WebPageDesc
        ' The page is registered with HomeSeer's web server before its menu link is added through
        ' callback.
        hs.RegisterPage(link, IFACE_NAME, Instance)
        wpd.plugInName = IFACE_NAME
        wpd.plugInInstance = Instance
        wpd.link = link
        ' The instance is appended to the link text, so link "Foo" with no link text on instance
        ' "2" gives "Foo - 2", and on an empty instance just "Foo"; the page title then defaults
        ' to that same text.
        wpd.linktext = If(linktext = "", link, linktext) & If(Instance = "", "", " - " & Instance)
        wpd.page_title = If(page_title = "", wpd.linktext, page_title)
        callback.RegisterLink(wpd)
    End Sub

    ''' <summary>
    ''' Unlike RegisterWebPage, this neither calls hs.RegisterPage nor adds the instance to the link
    ''' text.
    ''' </summary>
    Public Sub RegisterConfigPage(ByVal link As String, Optional linktext As String = "", Optional page_title As String = "")
        Dim wpd As New WebPageDesc
        wpd.plugInName = IFACE_NAME
        wpd.plugInInstance = Instance
        wpd.link = link
        wpd.linktext = If(linktext = "", link, linktext)
        wpd.page_title = If(page_title = "", wpd.linktext, page_title)
        callback.RegisterConfigLink(wpd)
    End Sub

    ''' <summary>
    ''' The help link has a fixed path, sets no instance, and goes through hs rather than callback.
    ''' </summary>
    Public Sub RegisterHelpPage()
        Dim wpd As New WebPageDesc
        wpd.plugInName = IFACE_NAME
        wpd.link = "LanvalinHue/help.html"
        wpd.linktext = IFACE_NAME & " help"
        wpd.page_title = IFACE_NAME & " help"
        hs.RegisterHelpLink(wpd)
    End Sub
End Module
