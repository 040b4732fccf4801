Imports System.Collections.Concurrent
Imports System.IO
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Scheduler
Imports Scheduler.Classes

Partial Module HueTools

#Region "devicecode"

    ''' <summary>
    '''     Creates a new device
    ''' </summary>
    ''' <param name="ID">ID as known on bridge</param>
    ''' <param name="BridgeSerial"> the Bridge serial (bridge.Uniqueid)</param>
    ''' <param name="Subtype">subtype to be created</param>
    ''' <remarks>
    '''     Handshake for HS3
    ''' 
    '''     This may also be called during initialisation for lights found in config file
    '''     but not in bridge config.
    ''' </remarks>
  Friend Sub CreateNewDevice(ID As String, BridgeSerial As String, Subtype As ApiSubTypes, _
                             Optional ByRef LightRow As HueDataSet.MyLightsTableRow = Nothing,
                             Optional ByRef GroupRow As HueDataSet.MyGroupsTableRow = Nothing)

    Dim LampName As String
    Dim LampType As HueDataSet.LampTypesTableRow = Nothing
    If LightRow IsNot Nothing  _
    Then Log("CreateNewDevice:start for " & LightRow.Name & " ID=" & ID, LogLevel.Debug)
    If GroupRow IsNot Nothing  _
    Then Log("CreateNewDevice:start for " & GroupRow.Name & " ID=" & ID, LogLevel.Debug)

    Try
      ' Bridged lamp
      If Subtype = ApiSubTypes.Light Then
        ' For lights the bridge serial comes from the row, and the passed value is overwritten.
        ' LightRow must be set for this subtype; otherwise the NullReferenceException ends in the
        ' Catch below.
        BridgeSerial = LightRow.BridgeSerial
        ' An empty Modelid becomes "Unknown" and is committed. This way the lamp type key, the
        ' device address and the images never use an empty model id.
        If LightRow.Modelid = "" Then
          LightRow.Modelid = "Unknown"
          LightRow.AcceptChanges()
        End If
        LampName = LightRow.Modelid & "-" & ID
        If LightRow.LampTypesTableRow Is Nothing Then
          CreateNewLampType(LightRow)
          LampName = LightRow.LampTypesTableRow.ModelID & "-" & ID
        End If
        'Make the lamp parent device 
        Dim reflight As Integer = CreateDevice(ID, 0, LightRow.Modelid, LightRow.Name, ApiSubTypes.Light, BridgeSerial, ApiSubTypes.Light, LightRow.Uniqueid)
        ' CShort throws OverflowException for a reference above 32767. The Catch below logs it,
        ' and the row is left with only some refs filled. A failed CreateDevice returns 0, which
        ' is stored as it is.
        LightRow.Ref = CShort(reflight)
        LightRow.RefBri = 0
        ' added lamp
        'Changed to ID in V2.0.1.1 to correct device addressing.
        If HueSatEnabled(LightRow.Type) Then
          ' Hue and Sat children are made only when HueSatEnabled holds for the type. Their
          ' subtype argument Light makes CreateDevice give them lamp images, not group images.
          LightRow.RefHue = CShort(CreateDevice(ID, reflight, LightRow.Modelid, LightRow.Name, ApiSubTypes.LightHue, BridgeSerial, ApiSubTypes.Light))
          LightRow.RefSat = CShort(CreateDevice(ID, reflight, LightRow.Modelid, LightRow.Name, ApiSubTypes.LightSat, BridgeSerial, ApiSubTypes.Light))
        End If
        If CTEnabled(LightRow.Type) Then _
          LightRow.RefCT = CShort(CreateDevice(ID, reflight, LightRow.Modelid, LightRow.Name, ApiSubTypes.LightCT, BridgeSerial, ApiSubTypes.Light))
        ' Groep
      ElseIf Subtype = ApiSubTypes.Group Then
        BridgeSerial = GroupRow.BridgeSerial
        ' Create the parent device for the group. Add reachable pair for luminaires
        Dim refgroup As Integer
        If GroupRow.Uniqueid <> "" Then
          refgroup = CreateDevice(ID, 0, "LanvalinHueGroup", GroupRow.Name, ApiSubTypes.Group, BridgeSerial, _
                                  ApiSubTypes.Bridge, luminaire:=True)
        Else
          refgroup = CreateDevice(ID, 0, "LanvalinHueGroup", GroupRow.Name, ApiSubTypes.Group, BridgeSerial, ApiSubTypes.Bridge)
        End If
        GroupRow.Ref = CShort(refgroup)
        GroupRow.RefBri = 0
        ' Ref is committed before Groupcheck runs.
        GroupRow.AcceptChanges()
        ' HS 3.0.0.435 ' code moved from page building
        ' Code for specific scenes
        Groupcheck(GroupRow)
      Else
        ' No device is made for any other subtype.
        Log("called with invalid subtype: " & Subtype & " routine stopped", LogLevel._Error)
        If TrSwitchAll.TraceVerbose AndAlso LightRow IsNot Nothing  _
        Then  Log( DisplayObjectInfo(LightRow), LogLevel.Verbose)
        If TrSwitchAll.TraceVerbose AndAlso GroupRow IsNot Nothing  _
        Then  Log( DisplayObjectInfo(GroupRow), LogLevel.Verbose)
        Exit Sub
      End If
      ' clean up after device creation
      If Subtype = ApiSubTypes.Light Then
        Log("Devices added for new light " & LightRow.Name, LogLevel.Normal)
        ' state is only needed by CreateNewLampType to guess the features of an unknown Type. That
        ' has already run by now, so state is dropped before committing.
        LightRow.state = Nothing
        LightRow.AcceptChanges()
        If TrSwitchAll.TraceVerbose  _
        Then  Log("Device created: " & LightRow.Name & " of type " & LightRow.Type, LogLevel.Verbose)
      End If
      If Subtype = ApiSubTypes.Group Then
        Log("Devices added for new group " & GroupRow.Name, LogLevel.Normal)
        If TrSwitchAll.TraceVerbose Then  Log("Device created: " & GroupRow.Name, LogLevel.Verbose)
      End If
    Catch ex As Exception
      Log(ex.Message, LogLevel._Error)
      If TrSwitchAll.TraceVerbose Then
        Log(GetExceptionInfo(ex), LogLevel.Verbose)
        If LightRow IsNot Nothing  _
        Then  Log( DisplayObjectInfo(LightRow), LogLevel.Verbose)
        If GroupRow IsNot Nothing  _
        Then  Log( DisplayObjectInfo(GroupRow), LogLevel.Verbose)

      End If
    End Try


  End Sub

  ''' <summary>
  '''     Creates (adds) a new lamptype.
  ''' </summary>
  ''' <param name="lightrow">lamp to make the type from</param>
  ''' <returns></returns>
  ''' <remarks>
  ''' Creating a type is given  Type af linght text and attributes 
  ''' </remarks>
  Public Function CreateNewLampType(lightrow As HueDataSet.MyLightsTableRow) As HueDataSet.LampTypesTableRow
    ' Each case only switches features off. Anything not set keeps the LampTypes column default,
    ' so "Extended color light" keeps all of them.
    Dim LampType As HueDataSet.LampTypesTableRow = LampTypesTable.NewLampTypesTableRow
    LampType.ModelID = lightrow.Modelid
    Select Case lightrow.Type
      Case "Extended color light"
        'H,S,CT and Dim
      Case "Color light"
        ' H,S and Dim
        LampType.ctEnabled = False
      Case "Color temperature light"
        ' CT and Dim
        LampType.HueEnabled = False
        LampType.xyEnabled = False
      Case "Dimmable light"
        ' Dim
        LampType.ctEnabled = False
        LampType.HueEnabled = False
        LampType.xyEnabled = False
      Case "On/Off plug-in unit"
        ' only switch
        LampType.ctEnabled = False
        LampType.HueEnabled = False
        LampType.xyEnabled = False
        LampType.BrightEnabled = False
      ' An unknown Type needs lightrow.state to be set; with state Nothing this throws to the
      ' caller. A reported hue keeps all the defaults. A reported ct drops only hue and xy. With
      ' neither, colour is dropped but brightness is left at its default.
      Case else
        ' unknown - all possibility 
        ' take best estimate from supplied state.
        If lightrow.state.hue IsNot Nothing Then
          ' color
        ElseIf lightrow.state.ct IsNot Nothing Then
          ' ct
          LampType.HueEnabled = False
          LampType.xyEnabled = False
        Else
          ' not color or tem supported
          LampType.ctEnabled = False
          LampType.HueEnabled = False
          LampType.xyEnabled = False

        End If
        Log("Unknown lamptype found: Modelid=" & LampType.ModelID & " Type= " & lightrow.Type, LogLevel.Normal)
        Log("Assuming possibilities based on state ", LogLevel.Normal)
    End Select
    ' ModelID is the key FindByModelID looks up, so a type already in the table makes this add
    ' throw. CreateNewDevice only calls here when the light has no type row.
    LampTypesTable.AddLampTypesTableRow(LampType)

    UpdateLampTypes()

    ' This warning is logged for every added type, including the five known Type strings.
    Log(
      "Unknown device type discovered:" & LampType.ModelID & " Please report this type to plugin owner, including possibilities like color, colortemperature etc? ",
      LogLevel.Warning)

    Return LampType
  End Function

  ''' <summary>
  '''     Create a a HomeSeer device of a specific group or device type
  ''' </summary>
  ''' <param name="ID">ID as known on bridge</param>
  ''' <param name="pref">reference of parent node </param>
  ''' <param name="Lamptype">type of lamp, assumed to be in lightype table</param>
  ''' <param name="LampName">Name of the lamp</param>
  ''' <param name="type">light sub type id</param>
  ''' <param name="BridgeSerial">Serial of bridge</param>
  ''' <param name="subtype">used to find out if it is called to create a child of a group or light</param>
  ''' <param name="uniqueid">uniqueid of the lamp</param>
  ''' <returns>reference of created device, zero on failure</returns>
  ''' <remarks></remarks>
  Friend Function CreateDevice(ID As String, pref As Integer, Lamptype As String, LampName As String, type As ApiSubTypes,
                               BridgeSerial As String, Optional subtype As ApiSubTypes = ApiSubTypes.Bridge,
                               Optional uniqueid As String = "", Optional luminaire As Boolean = False) As Integer
    Dim cref As Integer

    ' Create our device
    cref = hs.NewDeviceRef(LampName)
    Dim cDevice As DeviceClass = hs.GetDeviceByRef(cref)
    ' add plugindata
    Dim pExtraData As New PlugExtraData.clsPlugExtraData

    Dim strDeviceType As String = ""
    Dim base_address As String
    Dim Lamptypebase As String = Lamptype
    ' Children append a letter to this base. For example, Lamptype "LCT001" and ID "3" give
    ' "LCT001-3", then "LCT001-3H", "LCT001-3S" and "LCT001-3K" for hue, saturation and CT.
    base_address = Lamptypebase & "-" & ID
    Dim dName As String = LampName

    If TrSwitchAll.TraceVerbose Then  Log("starting",  LogLevel.Verbose)
    Try
      ' create parent device for lights
      Select Case type
        Case ApiSubTypes.LightHue
          InitHSDevice(cDevice, LampName & " (Hue)", type)
          cDevice.Address(hs) = base_address & "H"
          cDevice.Device_Type_String(hs) = Lamptypebase & "Hue"
          ' Only the three child subtypes get SetParentChild. Every other type becomes a root
          ' parent, with Can_Dim taken from Can_DimDevices.
          SetParentChild(pref, cref)
        Case ApiSubTypes.LightSat
          InitHSDevice(cDevice, LampName & " (Sat)", type)
          cDevice.Address(hs) = base_address & "S"
          cDevice.Device_Type_String(hs) = Lamptypebase & "Sat"
          SetParentChild(pref, cref)
        Case ApiSubTypes.LightCT
          InitHSDevice(cDevice, LampName & " (CT)", type)
          cDevice.Address(hs) = base_address & "K"
          cDevice.Device_Type_String(hs) = Lamptypebase & "CT"
          SetParentChild(pref, cref)
        Case else
          InitHSDevice(cDevice, LampName, type)
          cDevice.Address(hs) = base_address
          cDevice.Device_Type_String(hs) = Lamptypebase
          cDevice.Relationship(hs) = Enums.eRelationship.Parent_Root
          cDevice.Can_Dim(hs) = Can_DimDevices
      End Select

      'add plugindata
      PEDAdd(pExtraData, "Version", DeviceVersion)
      PEDAdd(pExtraData, "ID", ID)
      PEDAdd(pExtraData, "Lamptype", Lamptype)
      PEDAdd(pExtraData, "BridgeSerial", BridgeSerial)
      ' The recovery and de-registration flags and the uniqueid go only on light parent devices,
      ' never on groups or children.
      If type = ApiSubTypes.Light Then
        ' v 1.6
        ' for recovery of orphan lights
        PEDAdd(pExtraData, "Recover", False)
        PEDAdd(pExtraData, "SuspectAfterDeRegistration", False)
        PEDAdd(pExtraData, "uniqueid", uniqueid)
      End If

      cDevice.PlugExtraData_Set(hs) = pExtraData

      ' set image of the parent device

      If type = ApiSubTypes.Group OrElse subtype = ApiSubTypes.Group Then
        ' Set the images to our custom ones
        If luminaire Then
          cDevice.ImageLarge(hs) = "images/LanvalinHue/LLM001_large.png"
          cDevice.Image(hs) = "images/LanvalinHue/LLM001_on.png"
        Else
          cDevice.Image(hs) = "images/LanvalinHue/LanvalinHueGroup.png"
          cDevice.ImageLarge(hs) = "images/LanvalinHue/LanvalinHueGroupLarge.png"
        End If
      Else
        ' Set the images based on the device type
        Dim lt = LampTypesTable.FindByModelID(Lamptype)
        If lt IsNot Nothing Then
          cDevice.Image(hs) = "images/LanvalinHue/" & lt.IconType & "_off.png"
          cDevice.ImageLarge(hs) = "images/LanvalinHue/" & lt.IconType & "_large.png"
        Else
          'should not occur but is the fail safe when lamptype discovery fails
          cDevice.Image(hs) = "images/LanvalinHue/ZLL_Light_off.png"
          cDevice.ImageLarge(hs) = "images/LanvalinHue/ZLL_Light_large.png"
        End If
      End If
      ' This save also stores the parent changes that SetParentChild left unsaved.
      hs.SaveEventsDevices()
      Log("CreatePairs: for " & cDevice.Name(hs), LogLevel.Debug)
      ' CreateDevice passes no luminaire flag, so pairs made from here use the plain group
      ' graphics.
      CreatePairs(cref, type, Lamptypebase)

      Return cref

    Catch ex As Exception
      Log(ex.Message, LogLevel._Error)
      If TrSwitchAll.TraceVerbose Then
        Log("ID=" & ID & " BridgeSerial=" & BridgeSerial & "ref=" & pref & " Lamptype=" & Lamptype & " LampName=" &
            LampName, LogLevel.Verbose)
        Log(GetExceptionInfo(ex), LogLevel.Verbose)
      End If
    End Try
    Return 0

  End Function

  ''' <summary>
  '''     Set the child parent relations decicevels
  ''' </summary>
  ''' <param name="pref">parent ref</param>
  ''' <param name="cref">child ref</param>
  ''' <remarks>Can only be donce for root but not child devices</remarks>
  Friend Sub SetParentChild(pref As Object, cref As Object)
    ' The child is marked, linked to its parent and saved first.
    Dim cDevice As DeviceClass = hs.GetDeviceByRef(cref)
    cDevice.Relationship(hs) = Enums.eRelationship.Child
    cDevice.AssociatedDevice_Add(hs, pref)
    ' save the change above, since the next line will be changing the device in memory without saving it
    hs.SaveEventsDevices()
    ' The parent edits below are not saved here. The SaveEventsDevices call in CreateDevice after
    ' its Select Case writes them.
    cDevice = hs.GetDeviceByRef(pref)
    cDevice.Relationship(hs) = Enums.eRelationship.Parent_Root
    cDevice.AssociatedDevice_Add(hs, cref)
  End Sub


  ''' <summary>
  '''     Create the ValueStatuspairs and ValueGraphicpairs
  ''' </summary>
  ''' <param name="ref"></param>
  ''' <param name="SubType"></param>
  ''' <param name="strDeviceType"></param>
  ''' <param name="luminaire"></param>
  Friend Sub CreatePairs(ByRef ref As Integer, SubType As Integer, strDeviceType As String, Optional luminaire As Boolean = False)

    'Create status / graphic pairs via Object VSPair
    Dim VSPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
    .Value = 0}
    Dim UseOk As Boolean
    Dim VGPair = New VSVGPairs.VGPair()
    Try
      ' SubType is the Integer value of the ApiSubTypes that CreateDevice passes. Values 1 and 2
      ' go to CreatePairLight, which acts only for Light and Group.
      If SubType = ApiSubTypes.Light Or SubType = ApiSubTypes.Group Then
        CreatePairLight(ref, SubType, strDeviceType, luminaire)
      End If
      ' Unlike the other branches, this one adds pairs without clearing earlier ones. Value -1
      ' shows Unreachable and 255 shows Available; 1 is a control-only button.
      If SubType = ApiSubTypes.Bridge Then
        ' OFF
        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
        .Value = BridgeValues.Unreachable, .Status = "Unreachable"}

        UseOk = hs.DeviceVSP_AddPair(ref, VSPair)
        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
        .Value = BridgeValues.Available, _
        .Status = "Available"}
        hs.DeviceVSP_AddPair(ref, VSPair)
        VSPair = New VSVGPairs.VSPair(ePairStatusControl.Control) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                                                        .Value = 1, _
                                                                        .Status = "cancel all animations", _
                                                                        .Render = Enums.CAPIControlType.Button}
        hs.DeviceVSP_AddPair(ref, VSPair)
        VGPair = New VSVGPairs.VGPair() With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                              .Set_Value = BridgeValues.Unreachable, _
                                              .Graphic = "images/LanvalinHue/" & strDeviceType & "_unreachable.png"}
        hs.DeviceVGP_AddPair(ref, VGPair)
        VGPair = New VSVGPairs.VGPair() With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                              .Set_Value = BridgeValues.Available, _
                                              .Graphic = "images/LanvalinHue/" & strDeviceType & ".png"}

        hs.DeviceVGP_AddPair(ref, VGPair)
      End If

      If SubType = ApiSubTypes.LightHue Then
        CreatePairHue(ref)
      End If

      If SubType = ApiSubTypes.LightSat Then
        CreatePairSat(ref)
      End If

      If SubType = ApiSubTypes.LightCT Then
        CreatePairCT(ref)
      End If


    Catch ex As Exception
      Log(ex.Message, LogLevel._Error)
      Log(GetExceptionInfo(ex),  LogLevel.Verbose)
    End Try

  End Sub

  ' Create status graphic pairs for CT dimming
  Friend Sub CreatePairCT(ref As Integer)
    ' Clearing first lets this run again on an existing device without doubling the pairs.
    hs.DeviceVSP_ClearAll(ref, True) ' remove all previous status-graphic pairs
    hs.DeviceVGP_ClearAll(ref, True)

    Dim CT = New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                                                 .RangeStart = 0, _
                                                                 .Render = Enums.CAPIControlType.ValuesRangeSlider}
    ' The bridge's ct scale runs from 153 to 500 mireds, which count the opposite way to Kelvin.
    ' So in Kelvin mode the start is taken from 500 and the end from 153, keeping RangeStart below
    ' RangeEnd.
    CT.RangeStart = If(ShowKelvin, ConvertColor.CT2Kelvin(500), 153)
    CT.RangeEnd = If(ShowKelvin, ConvertColor.CT2Kelvin(153), 500)
    CT.ControlUse = ePairControlUse.Not_Specified
    If ShowKelvin Then CT.RangeStatusSuffix = "K"
    CT.ControlUse = ePairControlUse.Not_Specified

    hs.DeviceVSP_AddPair(ref, CT)

    ' The graphic range repeats the status range in the same unit, so every slider value has an
    ' image.
    Dim GP = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                        .RangeStart = If(ShowKelvin, ConvertColor.CT2Kelvin(500), 153), _
                                        .RangeEnd = If(ShowKelvin, ConvertColor.CT2Kelvin(153), 500), _
                                        .Graphic = "/images/LanvalinHue/ct.png"}

    hs.DeviceVGP_AddPair(ref, GP)

    ' Common section

    CreatePairCommon(ref)

  End Sub

  ' Create status graphic pairs for HUE dimming
  Friend Sub CreatePairHue(ref As Integer)

    'notes:
    '- index 0 of the VSVPairs could legally be -1 BUT there appears to be a bug in HS3: if you create a color picker VSVPair at index 0, 
    '  the color picker doesn't work and colorspeedslider disappears. So start at nonzero indexes
    '- if you create two ranges, e.g. of 0 to 359 and 0 to 255, it won't work as both ranges are lost in the HSCF.

    hs.DeviceVSP_ClearAll(ref, True) ' remove all previous status-graphic pairs
    hs.DeviceVGP_ClearAll(ref, True)

    Dim VSPair As VSVGPairs.VSPair
    If ColorPicker Then
      ' Adding colorpicker
      VSPair = _
        New VSVGPairs.VSPair(ePairStatusControl.Control) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                                               .Value = -1, _
                                                               .Status = "color picker", _
                                                               .Render = Enums.CAPIControlType.Color_Picker, _
                                                               .ControlUse = ePairControlUse.Not_Specified}
      hs.DeviceVSP_AddPair(ref, VSPair)
    End If
    'Adding slider
    VSPair = _
      New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                                          .RangeStart = 0, _
                                                          .Render = Enums.CAPIControlType.ValuesRangeSlider, _
                                                          .RangeEnd = 65535, _
                                                          .ControlUse = ePairControlUse.Not_Specified}

    ' The slider covers the bridge's full hue scale, from 0 to 65535.
    hs.DeviceVSP_AddPair(ref, VSPair)
    'add graphic
    Dim GP = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                        .RangeStart = 0, _
                                        .RangeEnd = 65535, _
                                        .Graphic = "/images/LanvalinHue/color_hue.png"}
    hs.DeviceVGP_AddPair(ref, GP)

    ' Common section

    CreatePairCommon(ref)

  End Sub

  ' Create status grpahic pair for Saturation dimmning
  Friend Sub CreatePairSat(ref As Integer)

    'notes:
    '- index 0 of the VSVPairs could legally be -1 BUT there appears to be a bug in HS3: if you create a colorpicker VSVPair at index 0, 
    '   the color picker doesn't work and colorspeedslider disappears. So start at nonzero indexes


    hs.DeviceVSP_ClearAll(ref, True) ' remove all previous status-graphic pairs
    hs.DeviceVGP_ClearAll(ref, True)

    Dim sat = _
      New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                                          .RangeStart = 0, _
                                                          .Render = Enums.CAPIControlType.ValuesRangeSlider, _
                                                          .RangeEnd = 254, _
                                                          .ControlUse = ePairControlUse.Not_Specified}

    ' Saturation uses the bridge's scale of 0 to 254.
    hs.DeviceVSP_AddPair(ref, sat)

    Dim GP2 = New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.Range, _
                                         .RangeStart = 0, _
                                         .RangeEnd = 254, _
                                         .Graphic = "/images/LanvalinHue/color_sat.png"}
    ' There is no CreatePairCommon call here, so the Sat device gets no Up/Down buttons, unlike
    ' Hue and CT.
    hs.DeviceVGP_AddPair(ref, GP2)
  End Sub

  ' Create shared pairs

  Friend Sub CreatePairCommon(ref As Integer)

    Dim VSPair = _
      New VSVGPairs.VSPair(ePairStatusControl.Control) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                                             .Value = LightsValues.Dim_Down, _
                                                             .Render = Enums.CAPIControlType.Button, _
                                                             .Status = "Down", _
                                                             .ControlUse = ePairControlUse.Not_Specified}
    hs.DeviceVSP_AddPair(ref, VSPair)

    VSPair = _
      New VSVGPairs.VSPair(ePairStatusControl.Control) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                                             .Value = LightsValues.Dim_Up, _
                                                             .Render = Enums.CAPIControlType.Button, _
                                                             .Status = "Up", _
                                                             .ControlUse = ePairControlUse.Not_Specified}

    hs.DeviceVSP_AddPair(ref, VSPair)

  End Sub

  Friend Sub CreatePairLight(ByRef ref As Integer, subtype As ApiSubTypes, strDeviceType As String, luminaire As Boolean)

    Dim VSPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
    ' NoDim is read before the subtype check below. For a light whose strDeviceType has no
    ' LampTypes row, FindByModelID returns Nothing and this line throws. CreatePairs then logs it,
    ' and the device keeps its old pairs. Groups always get False.
    Dim NoDim As Boolean = (If(subtype = ApiSubTypes.Light,  _
    Not _
                            LampTypesTable.FindByModelID(strDeviceType).BrightEnabled, _
                                False))
    ' Clearing here means a rebuild replaces the earlier pairs instead of adding to them.
    hs.DeviceVGP_ClearAll(ref, True)
    hs.DeviceVSP_ClearAll(ref, True)
    ' Add status_graphic pairs for ON/OFF 
    VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
    VSPair.Value = LightsValues.Off
    Dim LampType As HueDataSet.LampTypesTableRow = Nothing
    Dim GP = New VSVGPairs.VGPair()
    ' Any other subtype returns here after the clears above, which leaves the device with no
    ' pairs.
    If Not subtype = ApiSubTypes.Group AndAlso  Not subtype = ApiSubTypes.Light Then  Return
    GP.PairType = VSVGPairs.VSVGPairType.SingleValue
    GP.Set_Value = LightsValues.Off
    If subtype = ApiSubTypes.Light Then
      LampType = LampTypesTable.FindByModelID(strDeviceType)
      ' For example, IconType "ZLL_Light" gives "images/LanvalinHue/ZLL_Light_off.png".
      GP.Graphic = "images/LanvalinHue/" & LampType.IconType & "_off.png"
    Else
      ' Same background for all groups
      If luminaire Then
        GP.Graphic = "images/LanvalinHue/LLM001_off.png"
      Else
        GP.Graphic = "images/LanvalinHue/LanvalinHueGroupLarge_small.png"
      End If
    End If

    VSPair.Value = LightsValues.Off
    VSPair.Status = "Off"
    VSPair.Render = Enums.CAPIControlType.Button
    VSPair.Render_Location.Row = 1
    VSPair.Render_Location.Column = 1
    VSPair.ControlUse = ePairControlUse._Off
    hs.DeviceVSP_AddPair(ref, VSPair)
    hs.DeviceVGP_AddPair(ref, GP)
    'On/Off button
    VSPair = _
      New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = LightsValues.[On], .PairType = VSVGPairs.VSVGPairType.SingleValue, _
                                                          .Render = Enums.CAPIControlType.Button, .Status = "On"}
    VSPair.Render_Location.Row = 1
    VSPair.Render_Location.Column = 2
    VSPair.ControlUse = ePairControlUse._On
    hs.DeviceVSP_AddPair(ref, VSPair)
    GP.Set_Value = LightsValues.[On]
    If subtype = ApiSubTypes.Light Then
      GP.Graphic = "images/LanvalinHue/" & LampType.IconType & "_on.png"
    Else
      ' Same background for all groups
      If luminaire Then
        GP.Graphic = "images/LanvalinHue/LLM001_on.png"
      Else
        GP.Graphic = "images/LanvalinHue/LanvalinHueGroupLarge_small.png"
      End If
    End If
    hs.DeviceVGP_AddPair(ref, GP)

    ' Only if bridge is sending effect parameters 
    ' Other buttons
    If Not NoDim Then
      ' Alert (256) and Colour loop (257) exist only for dimmable types. Colour loop is built here
      ' but added after the type check below.
      VSPair = _
        New VSVGPairs.VSPair(ePairStatusControl.Control) With _
        {
          .PairType = VSVGPairs.VSVGPairType.SingleValue,
          .Value = LightsValues.Alert,
          .Render = Enums.CAPIControlType.Button,
          .Status = "Alert",
          .ControlUse = ePairControlUse.Not_Specified _
          }
      VSPair.Render_Location.Row = 1

      VSPair.Render_Location.Column = 3
      hs.DeviceVSP_AddPair(ref, VSPair)

      VSPair = New VSVGPairs.VSPair(ePairStatusControl.Control)
      VSPair.Render_Location.Row = 1
      VSPair.Render_Location.Column = 4
      VSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
      VSPair.Value = LightsValues.Colourloop
      VSPair.Status = "Colour loop"
      VSPair.Render = Enums.CAPIControlType.Button
      VSPair.ControlUse = ePairControlUse.Not_Specified
    End If

    ' Every group gets the Colour loop button. A light gets it only when its type is hue-capable
    ' and its ModelID is not "FLS-H3".
    If subtype = ApiSubTypes.Group Then
      hs.DeviceVSP_AddPair(ref, VSPair)
    Else
      LampType = LampTypesTable.FindByModelID(strDeviceType)
      ' FLS-H3 is special
      If LampType.HueEnabled And LampType.ModelID <> "FLS-H3" Then hs.DeviceVSP_AddPair(ref, VSPair)

      'Adding reachable pair for lights
      VSPair = _
        New VSVGPairs.VSPair(ePairStatusControl.Status) _
        With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = LightsValues.Unreachable, .Status = "Unreachable"}
      ' Only lights get an Unreachable status at -1; this routine gives groups none.
      hs.DeviceVSP_AddPair(ref, VSPair)
      'add corresponding  graphic
      GP = New VSVGPairs.VGPair() With _
      {
        .PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = LightsValues.Unreachable, _
        .Graphic = "images/LanvalinHue/" & LampType.IconType & "_unreachable.png"
        }
      hs.DeviceVGP_AddPair(ref, GP)
    End If

    If Not NoDim Then
      ' The slider starts at 1 so that value 0 stays with the Off pair. Its top is 100 in percent
      ' mode and 254 otherwise, the bridge's brightness maximum.
      VSPair = New VSVGPairs.VSPair(ePairStatusControl.Both) With _
      {
        .PairType = VSVGPairs.VSVGPairType.Range, .Render = Enums.CAPIControlType.ValuesRangeSlider,
        .RangeStart = 1, .RangeEnd = If(DimPercentage, 100, 254)
        }
      VSPair.Render_Location.Row = 2
      VSPair.Render_Location.Column = 1
      ' The slider spans three columns of row 2, below the Off, On and Alert buttons in row 1.
      VSPair.Render_Location.ColumnSpan = 3
      VSPair.ControlUse = ePairControlUse._Dim
      VSPair.RangeStatusSuffix = If(DimPercentage, "%", "")
      hs.DeviceVSP_AddPair(ref, VSPair)

      GP = _
        New VSVGPairs.VGPair() _
        With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = If(DimPercentage, 100,  254)}

      GP.Graphic = If(subtype = ApiSubTypes.Group, "images/LanvalinHue/LanvalinHueGroupLarge_small.png", "images/LanvalinHue/" & LampType.IconType & "_on.png")

      hs.DeviceVGP_AddPair(ref, GP)
    End If
  End Sub

#End Region

End Module
