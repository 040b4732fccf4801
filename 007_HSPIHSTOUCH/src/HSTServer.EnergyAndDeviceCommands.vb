' Answers client requests for energy and device data by querying the HomeSeer host object hs,
' flattening the results into delimited text and sending each reply through Command_Args.sender,
' tagged with the request id. Every reply is the id, a pipe, a payload and a closing vbStx. On
' failure the payload is left empty or set to a marker such as "NOTHING", so the client still gets
' an answer. Fields in a record are separated by Chr(3) and records by Chr(6), except in the bulk
' status reply, which ends each record with Chr(4). The device-listing handlers share the cached
' enumerator gDE, creating it from hs on first use and then walking its LocalCopy, and
' EnergyCommand_GetAll relies on EnergyGetTotalValueForRoot to sum one energy type across a root's
' associated devices.
Imports System.Drawing
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler.Classes

Partial Friend Class HSTServer

    ''' <summary>
    ''' Expects parms as five pipe-separated fields: energy ID, device IDs, graph kind, a numeric
    ''' dma value and a graph type string, passed in that order to hs.Energy_GetGraph. The resulting
    ''' image is returned as base64 text.
    ''' </summary>
    Protected Sub EnergyCommand_GetGraph(ByVal Command_Args As Command_Data)
        Dim devIDs As String = ""
        Dim GraphType As String = ""


        Try
            ' If the split fails, dataArray is left Nothing, so indexing it in the next block
            ' throws and takes the empty-reply path.
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        Dim eID As Integer
        Dim eGraph As Integer
        Dim dma As Integer

        Try
            ' A missing or non-numeric field throws somewhere in this block. For example, parms
            ' "5|0|1" fails at index 3, and the client gets the id followed by an empty payload.
            eID = Convert.ToInt32(Command_Args.dataArray(0)) 'ID of the energy device or energy abstraction device, or zero for all devices
            ' devIDs is a string, so the converted integer is stored back as text, e.g. "12"
            ' becomes 12 and then "12". A value that is not a single integer throws here.
            devIDs = Convert.ToInt32(Command_Args.dataArray(1))
            eGraph = Convert.ToInt32(Command_Args.dataArray(2)) 'hs.energy.eGraph.Energy_Bar_Graph_By_Period
            dma = Convert.ToInt32(Command_Args.dataArray(3))
            GraphType = Command_Args.dataArray(4)
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
            WriteDebug("Exception building energy graph: " + ex.Message)
            Exit Sub
        End Try

        Try

            Dim img As Image

            'This is another pain in the butt function. The paramters passed to the least are the same ID and RefID values used for init and history
            img = hs.Energy_GetGraph(eID, devIDs, eGraph, dma, GraphType)

            If img IsNot Nothing Then
                'code below converts the image to system.image and to base64 encoded string. Then it is put
                'in a div tag and sent to the iPad for display.
                Dim imc As New ImageConverter
                ' ImageConverter serializes the image into a byte array. The image is disposed
                ' straight after, since the bytes no longer depend on it.
                Dim imageBytes As Byte() = imc.ConvertTo(img, GetType(Byte()))
                img.Dispose()
                ' Base64 keeps the binary image free of the pipe and control characters used as
                ' delimiters in the reply.
                Dim base64String As String = Convert.ToBase64String(imageBytes)
                Command_Args.sender.SendData(Command_Args.id & "|" & base64String & vbStx)
            Else
                ' A null image from HomeSeer is reported the same way as an error, with an empty
                ' payload.
                Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
            End If

        Catch ex As Exception
            'send back a null value to report the error so the iPad program doesn't time out
            Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
        End Try


    End Sub

    ''' <summary>
    ''' Lists HomeSeer's graph data IDs as key, Chr(3), name records. Unlike the device lists, every
    ''' record here ends with Chr(6), the last one included. A null or empty list gives an empty
    ''' payload rather than an error.
    ''' </summary>
    Protected Sub EnergyCommand_GetGraphTypes(ByVal Command_Args As Command_Data)
        Dim outp As New StringBuilder()

        Try

            Dim dID As KeyValuePair(Of Integer, String)
            Dim eDevs As SortedList(Of Integer, String) = hs.Energy_GetGraphDataIDs

            If ((eDevs IsNot Nothing) AndAlso (eDevs.Count > 0)) Then
                For Each dID In eDevs
                    outp.Append(dID.Key.ToString & Chr(3) & dID.Value & Chr(6))
                Next
            End If

        Catch ex As Exception
            ' Errors are logged and the method exits before the normal send, so each request gets
            ' exactly one reply.
            Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
            WriteDebug("Exception building energy graph references: " + ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id + "|" + outp.ToString() + vbStx)

    End Sub
    ''' <summary>
    ''' Uses the same record format as the graph types, but the list comes from
    ''' Energy_GetEnergyRefs(True).
    ''' </summary>
    Protected Sub EnergyCommand_GetAvailableEnergyDevices(ByVal Command_Args As Command_Data)
        Dim outp As New StringBuilder()

        Try

            Dim dID As KeyValuePair(Of Integer, String)
            Dim eDevs As SortedList(Of Integer, String) = hs.Energy_GetEnergyRefs(True)

            If ((eDevs IsNot Nothing) AndAlso (eDevs.Count > 0)) Then
                For Each dID In eDevs
                    outp.Append(dID.Key.ToString & Chr(3) & dID.Value & Chr(6))
                Next
            End If

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
            WriteDebug("Exception building available energy devices references: " + ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id + "|" + outp.ToString() + vbStx)

    End Sub

    ''' <summary>
    ''' Emits one record per energy child device of a qualifying type. Each record describes the
    ''' child's root, and the type code comes from the child.
    ''' </summary>
    Protected Sub EnergyCommand_GetAll(ByVal Command_Args As Command_Data)
        Dim outp As New StringBuilder()
        ' Returns a list of the energy root devices in the system.
        ' Type-Ref-Name-Location-Location2-Total
        '
        ' Delimited by a <Chr(3)>, with each device's data delimited by a <Chr(6)>

        Dim dev As DeviceTypeInfo_m.DeviceTypeInfo
        Dim ndv As DeviceClass
        Dim hs_devenum As clsDeviceEnumeration

        ' Reuses the cached gDE enumerator when present; otherwise it fetches one from HomeSeer
        ' and caches it for later calls.
        If gDE IsNot Nothing Then
            hs_devenum = gDE
        Else
            hs_devenum = hs.GetDeviceEnumerator
            gDE = hs_devenum
        End If

        If hs_devenum Is Nothing Then
            hs.WriteLog("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
            ' Without an enumerator the method returns without sending anything, so the client
            ' gets no reply to this request.
            Exit Sub
        End If

        Try
            For Each ndv In gDE.LocalCopy

                ' Only children using the energy API qualify. Each child's root is reached through
                ' its first associated device.
                dev = ndv.DeviceType_Get(Nothing)

                If dev.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy AndAlso _
                    ndv.Relationship(Nothing) = Enums.eRelationship.Child Then

                    Dim revRoot As DeviceClass = Nothing

                    Try
                        ' A child with no associations throws on index 0. The empty Catch swallows
                        ' it, leaving revRoot Nothing, so that child is skipped.
                        revRoot = GetDeviceByRefLocal(ndv.AssociatedDevices(Nothing)(0), True)
                    Catch
                    End Try

                    If Not revRoot Is Nothing Then
                        ' Only Watts, Volts, KWH and Amps produce a record; other energy types are
                        ' ignored. Each matching child adds its own record, so two Watts children
                        ' under one root give two records with the same root and total.
                        Select Case dev.Device_Type
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts
                                ' The separator goes before every record except the first, so the
                                ' payload has no trailing Chr(6).
                                If outp.Length > 0 Then outp.Append(Chr(6))
                                ' A record looks like type code, Chr(3), root ref, Chr(3), name,
                                ' Chr(3), location, Chr(3), location2, Chr(3), total. For example,
                                ' a root with ref 42 gives "code", Chr(3), "42", and so on.
                                outp.Append(CInt(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts).ToString & Chr(3) & _
                                            revRoot.Ref(Nothing).ToString & Chr(3) & revRoot.Name(Nothing) & _
                                            Chr(3) & revRoot.Location(Nothing) & Chr(3) & _
                                            revRoot.Location2(Nothing) & Chr(3) & _
                                            EnergyGetTotalValueForRoot(revRoot, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts).ToString)
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts
                                If outp.Length > 0 Then outp.Append(Chr(6))
                                outp.Append(CInt(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts).ToString & Chr(3) & _
                                            revRoot.Ref(Nothing).ToString & Chr(3) & revRoot.Name(Nothing) & _
                                            Chr(3) & revRoot.Location(Nothing) & Chr(3) & _
                                            revRoot.Location2(Nothing) & Chr(3) & _
                                            EnergyGetTotalValueForRoot(revRoot, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts).ToString)
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH
                                If outp.Length > 0 Then outp.Append(Chr(6))
                                outp.Append(CInt(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH).ToString & Chr(3) & _
                                            revRoot.Ref(Nothing).ToString & Chr(3) & revRoot.Name(Nothing) & _
                                            Chr(3) & revRoot.Location(Nothing) & Chr(3) & _
                                            revRoot.Location2(Nothing) & Chr(3) & _
                                            EnergyGetTotalValueForRoot(revRoot, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH).ToString)
                            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps
                                If outp.Length > 0 Then outp.Append(Chr(6))
                                outp.Append(CInt(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps).ToString & Chr(3) & _
                                            revRoot.Ref(Nothing).ToString & Chr(3) & revRoot.Name(Nothing) & _
                                            Chr(3) & revRoot.Location(Nothing) & Chr(3) & _
                                            revRoot.Location2(Nothing) & Chr(3) & _
                                            EnergyGetTotalValueForRoot(revRoot, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps).ToString)
                        End Select
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception discards the partial output, and the client receives an empty payload.
            Command_Args.sender.SendData(Command_Args.id + "|" + vbStx)
            WriteDebug("Exception building energy information: " + ex.Message)
            Exit Sub
        End Try

        Command_Args.sender.SendData(Command_Args.id & "|" & outp.ToString() & vbStx)
    End Sub

    ''' <summary>
    ''' Sums hs.DeviceValueEx over the root's associated devices whose Device_Type equals api. KWH
    ''' totals keep their decimals; all other types are rounded. For example, Watts children at
    ''' 120.4 and 80.3 total 200.7 and return 201, while KWH children at 1.25 and 2.5 return 3.75.
    ''' </summary>
    Private Function EnergyGetTotalValueForRoot(ByVal dvroot As DeviceClass, ByVal api As DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy) As Double
        Dim cv As Double = 0

        ' A null root or one without associations totals 0.
        If dvroot Is Nothing Then Return cv

        If dvroot.AssociatedDevices(Nothing) Is Nothing Then Return cv

        Dim revChild As DeviceClass
        Dim dtiChild As DeviceTypeInfo_m.DeviceTypeInfo

        For i As Integer = 0 To dvroot.AssociatedDevices(Nothing).Length - 1
            ' Associated refs that don't resolve to a device are skipped and add nothing.
            revChild = GetDeviceByRefLocal(dvroot.AssociatedDevices(Nothing)(i), True)
            If revChild IsNot Nothing Then
                dtiChild = revChild.DeviceType_Get(Nothing)
                If dtiChild.Device_Type = api Then cv += hs.DeviceValueEx(revChild.Ref(Nothing))
            End If
        Next
        Select Case api
            Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH
                Return cv
            Case Else
                ' Math.Round without a mode uses banker's rounding, so 2.5 becomes 2 and 3.5
                ' becomes 4.
                Return Math.Round(cv, 0)
        End Select
    End Function

    ''' <summary>
    ''' Each visible device yields seventeen Chr(3)-separated fields in a fixed order: "1", name,
    ''' location, location2, ref, "A", "1", Can_Dim, "0", value, type string, interface, API code,
    ''' type code, subtype code, relationship code and associated refs. Records are separated by
    ''' Chr(6).
    ''' </summary>
    Protected Sub DeviceCommand_GetAllDevices(ByVal Command_Args As Command_Data)
        Dim outp As New StringBuilder

        Dim can_send As Boolean

        Dim dvValue As Double

        Try

            WriteDebug("Got data from " + Command_Args.sender.Name + " : " + Command_Args.data + " ")

            Dim hs_devenum As clsDeviceEnumeration

            If gDE IsNot Nothing Then
                hs_devenum = gDE
            Else
                hs_devenum = hs.GetDeviceEnumerator
                gDE = hs_devenum
            End If

            If hs_devenum Is Nothing Then
                hs.WriteLog("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
                Exit Sub
            End If

            Dim lDV As DeviceClass

            For Each lDV In gDE.LocalCopy

                ' Command_Args.dv holds the current device for the loop body. After the loop it
                ' still points at the last device enumerated.
                Command_Args.dv = lDV
                can_send = True


                'Don't show devices that have the HIDDEN bit set on them.
                If Command_Args.dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then
                    can_send = False
                End If

                If can_send = True Then
                    If Command_Args.dv IsNot Nothing Then
                        If outp.Length > 0 Then outp.Append(Chr(6))
                        outp.Append("1" & Chr(3))
                        outp.Append(Command_Args.dv.Name(Nothing) & Chr(3))
                        outp.Append(Command_Args.dv.Location(Nothing) & Chr(3))
                        outp.Append(Command_Args.dv.Location2(Nothing) & Chr(3))
                        outp.Append(Command_Args.dv.Ref(Nothing).ToString & Chr(3))
                        outp.Append("A" & Chr(3))
                        outp.Append("1" & Chr(3))
                        ' Can_Dim is sent as Boolean text, "True" or "False".
                        outp.Append(Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3))
                        outp.Append("0" & Chr(3))

                        'Get the device value, trapping for any problem
                        Try
                            ' A failed value read is sent as 0, so one bad device doesn't abort
                            ' the whole list.
                            dvValue = hs.DeviceValueEx(Command_Args.dv.Ref(Nothing))
                        Catch ex As Exception
                            dvValue = 0
                        End Try
                        ' Double.ToString uses the current culture, so the decimal separator
                        ' follows the server's locale settings.
                        outp.Append(dvValue.ToString & Chr(3))

                        'Custom handling for Z-WaveThermostats
                        If Command_Args.dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root And _
                        Command_Args.dv.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                            ' Root devices using the thermostat API get this fixed type string in
                            ' place of Device_Type_String.
                            outp.Append("Z-Wave Thermostat" + Chr(3))
                        Else
                            outp.Append(Command_Args.dv.Device_Type_String(Nothing) & Chr(3))
                        End If
                        outp.Append(Command_Args.dv.Interface(Nothing) & Chr(3))
                        outp.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_API).ToString & Chr(3))
                        outp.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_Type).ToString & Chr(3))
                        outp.Append(Convert.ToInt32(Command_Args.dv.DeviceType_Get(Nothing).Device_SubType).ToString & Chr(3))
                        Dim ad As String = ""
                        ' Associated refs are joined with commas; refs 12 and 15 become "12,15".
                        ' No associations leave the field empty. This is the last field, so no
                        ' Chr(3) follows it.
                        If Command_Args.dv.AssociatedDevices(Nothing) IsNot Nothing AndAlso Command_Args.dv.AssociatedDevices(Nothing).Length > 0 Then
                            For ndx As Integer = 0 To Command_Args.dv.AssociatedDevices(Nothing).Length - 1
                                If ad = "" Then
                                Else
                                    ad = ad & ","
                                End If
                                ad = ad & Command_Args.dv.AssociatedDevices(Nothing)(ndx).ToString
                            Next
                        End If
                        outp.Append(Convert.ToInt32(Command_Args.dv.Relationship(Nothing)).ToString & Chr(3))
                        outp.Append(ad)

                    End If

                End If
            Next

            Command_Args.sender.SendData(Command_Args.id & "|" & outp.ToString() & vbStx)

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & vbStx)
            WriteDebug("Exception in GetAllDevices: " + ex.Message)
            ' The Catch sends an empty payload first, then logs, so the client is answered even
            ' when logging fails.
            hs.WriteLog("HSTouch Server", "Error getting devices, do you have more than one device added to HomeSeer?")
        End Try


    End Sub


    ''' <summary>
    ''' parms is read with Val, so the leading numeric text is used and anything after it is
    ''' ignored; "17abc" gives 17. The reply is the HTML-decoded status, Chr(3), then the image
    ''' file, or "NOTHING" when the lookup fails.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceCAPIStatus(ByVal Command_Args As Command_Data)

        Dim CAPIStatus As CAPI.CAPIStatus

        Try
            CAPIStatus = hs.CAPIGetStatus(CInt(Val(Command_Args.parms.Trim())))
        Catch ex As Exception
            CAPIStatus = Nothing
        End Try

        If CAPIStatus IsNot Nothing Then
            ' HtmlDecode turns entities such as &amp; into plain characters before sending.
            Command_Args.sRet = System.Web.HttpUtility.HtmlDecode(CAPIStatus.Status) & Chr(3) & CAPIStatus.ImageFile
        Else
            Command_Args.sRet = "NOTHING"
        End If

        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

    End Sub

    ''' <summary>
    ''' Each record is ref, Chr(3), status, Chr(3), image, followed by Chr(4), the last record
    ''' included. Hidden devices are skipped, as are devices whose status lookup throws. On an
    ''' exception an empty reply is sent to the client.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceCAPIStatusAll(ByVal Command_Args As Command_Data)

        Dim outp As New StringBuilder
        Dim thisDeviceString As String

        Dim DevClass As DeviceClass
        Dim CAPIStatus As CAPI.CAPIStatus

        Try

            WriteDebug("Got data from " + Command_Args.sender.Name + " : " + Command_Args.data + " ")

            Dim hs_devenum As clsDeviceEnumeration

            If gDE IsNot Nothing Then
                hs_devenum = gDE
            Else
                hs_devenum = hs.GetDeviceEnumerator
                gDE = hs_devenum
            End If

            If hs_devenum Is Nothing Then
                hs.WriteLog("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
                Exit Sub
            End If

            Dim lDV As DeviceClass

            For Each lDV In gDE.LocalCopy


                DevClass = lDV

                'Don't show devices that have the HIDDEN bit set on them.
                If DevClass.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Then
                Else

                    Try
                        CAPIStatus = hs.CAPIGetStatus(DevClass.Ref(Nothing))
                    Catch ex As Exception
                        CAPIStatus = Nothing
                        ' Continue For skips this device without appending anything to the output.
                        Continue For
                    End Try
                    If CAPIStatus Is Nothing Then Continue For

                    Dim imgStr As String = CAPIStatus.ImageFile
                    ' The image path gets a leading slash. Paths containing "http" in any case are
                    ' kept as given. Any other path is looked up under gEXEPath\html and, if no
                    ' file exists there, replaced by a fallback.
                    If imgStr IsNot Nothing Then
                        If imgStr.StartsWith("/") = False Then imgStr = "/" & imgStr
                        If imgStr.ToLower.Contains("http") Then
                        Else
                            'Check to see if the image exists in the file system
                            Dim fullPath As String = gEXEPath & "\html" & imgStr
                            ' Slashes become backslashes for the file check. For example,
                            ' "/images/x.png" is checked at gEXEPath & "\html\images\x.png".
                            fullPath = FixPath(fullPath.Replace("/", "\"))
                            If Not IO.File.Exists(fullPath) Then

                                'Replace non-existent files with default image
                                If Not DevClass.Image(Nothing) = "" And Not DevClass.Image(Nothing) = Nothing Then
                                    imgStr = DevClass.Image(Nothing)
                                Else
                                    imgStr = "/images/HomeSeer/status/custom.gif"
                                End If
                            End If
                        End If
                    Else

                        'Replace null images with default image
                        imgStr = "/images/HomeSeer/status/custom.gif"
                    End If

                    ' Root devices send an empty status field, so their record is ref, Chr(3),
                    ' Chr(3), image.
                    If DevClass.Relationship(Nothing) = Enums.eRelationship.Parent_Root Then
                        thisDeviceString = DevClass.Ref(Nothing).ToString & Chr(3) & Chr(3) & imgStr
                    Else
                        thisDeviceString = DevClass.Ref(Nothing).ToString & Chr(3) & System.Web.HttpUtility.HtmlDecode(CAPIStatus.Status) & Chr(3) & imgStr
                    End If
                    outp.Append(thisDeviceString)

                    outp.Append(Chr(4))
                End If

            Next


            ' The payload is also kept in sRet before being sent.
            Command_Args.sRet = outp.ToString

            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|" & vbStx)
            hs.WriteLog("HSTouch Server Error", "Exception in GetAllDevices: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the controls for the device ref in parms. Each record has label, then 1 if the
    ''' control has no range or 2 if it has one, then control value, control type, control use,
    ''' range start and range end, with zeros for range start and end when there is no range.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceControl(ByVal Command_Args As Command_Data)

        Dim CCobj As CAPI.CAPIControl
        Dim CCarr() As CAPI.CAPIControl

        Try
            ' Clients flagged IsVer3_1 get CAPIGetControlEx(..., True); all others get
            ' CAPIGetControl. Non-numeric parms throw in Convert and lead to the "NOTHING" reply.
            If Command_Args.sender.IsVer3_1 Then
                CCarr = hs.CAPIGetControlEx(Convert.ToInt32(Command_Args.parms.Trim()), True)
            Else
                CCarr = hs.CAPIGetControl(Convert.ToInt32(Command_Args.parms.Trim()))
            End If

        Catch ex As Exception
            CCarr = Nothing
        End Try

        If CCarr IsNot Nothing Then

            Command_Args.sRet = ""

            Try
                Dim onoff As Integer = 0
                Dim outp As String = ""
                For Each CCobj In CCarr

                    ' Null entries are skipped without adding a separator.
                    If CCobj IsNot Nothing Then
                        If outp <> "" Then
                            outp &= Chr(6)
                        End If


                        If CCobj.Label IsNot Nothing Then
                            outp = outp & CCobj.Label & Chr(3)
                            ' Counts a control as on/off if its label is "on" or "off" in any
                            ' case, or if its ControlUse is _On or _Off. A control matching both
                            ' is counted once.
                            If (CCobj.Label.ToLower = "off") Or (CCobj.Label.ToLower = "on") Or (CCobj.ControlUse = HomeSeerAPI.ePairControlUse._On) Or (CCobj.ControlUse = HomeSeerAPI.ePairControlUse._Off) Then
                                onoff = onoff + 1
                            End If
                        Else
                            ' A control with no label sends a single space as its label.
                            outp = outp & " " & Chr(3)
                        End If
                        If CCobj.Range Is Nothing Then
                            outp = outp & CInt(1).ToString & Chr(3)
                        Else
                            outp = outp & CInt(2).ToString & Chr(3)
                        End If
                        outp = outp & CCobj.ControlValue.ToString & Chr(3)

                        outp = outp & CInt(CCobj.ControlType).ToString & Chr(3)
                        outp = outp & CInt(CCobj.ControlUse).ToString & Chr(3)

                        If CCobj.Range IsNot Nothing Then
                            Dim CCr As CAPI.CAPIControl.clsValueRange = CCobj.Range
                            outp = outp & CCr.RangeStart.ToString & Chr(3)
                            outp = outp & CCr.RangeEnd.ToString & Chr(3)
                        Else
                            outp = outp & "0" & Chr(3)
                            outp = outp & "0" & Chr(3)
                        End If
                    End If
                Next

                ' With two or more on/off controls, an extra "Toggle On/Off" record is appended
                ' with the fixed values 1, 9000, 5 and 0. This record has five fields, without
                ' range start or end, and it is added even when no other record precedes it.
                If onoff >= 2 Then
                    'just add the on/off buttons to the list for old dumb iPad app
                    outp = outp & Chr(6)
                    outp = outp & "Toggle On/Off" & Chr(3)
                    outp = outp & CInt(1).ToString & Chr(3)
                    outp = outp & "9000" & Chr(3)
                    outp = outp & CInt(5).ToString & Chr(3)
                    outp = outp & CInt(0).ToString & Chr(3)

                End If

                ' sRet was set to "" just above, so appending here amounts to assigning the whole
                ' list.
                Command_Args.sRet &= outp

            Catch ex As Exception
                ' An exception mid-loop discards the partial list, and this marker text is sent
                ' instead.
                Command_Args.sRet = "ERROR IN CCobj LOOP"
                hs.WriteLog("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " + ex.Message)
            End Try
        Else
            ' "NOTHING" is sent when the lookup threw or returned no array.
            Command_Args.sRet = "NOTHING"
        End If

        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)

    End Sub

End Class
