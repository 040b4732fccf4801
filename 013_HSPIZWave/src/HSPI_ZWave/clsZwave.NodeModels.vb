' Classifies Z-Wave nodes by the manufacturer ID, product type and product ID they report, with a
' few further tests on command classes and on parent/child status. Many checks exist as a pair of
' overloads. One overload takes a clsZWaveDevice and reads the identifiers through its ZWRoot. The
' other takes a clsDevicesInfo and usually reads its own Manufacturer_* properties, so a caller
' holding either object gets the same answer. Each identity check compares against fixed
' constants, returns as soon as a case is decided, and keeps no state, so the checks can be called
' in any order. IsPollable builds on these checks and adds node validity, listening and
' command-class tests to decide whether a device is polled.
Option Explicit On
Imports Scheduler
Imports Newtonsoft.Json
Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Imports HSPI_ZWave

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "IS Device Type"
    ''' <summary>
    ''' The check is a chain of early returns. Nothing, any manufacturer other than &amp;H113, or
    ''' any product type other than &amp;H4556 fails at once. After that, only product IDs 21556 and
    ''' 21557 (hex &amp;H5434 and &amp;H5435) succeed, and every other ID reaches the final Return
    ''' False. The identifiers are read directly from clsDevicesInfo, not through ZWRoot.
    ''' </summary>
    Friend Shared Function IsEvolveThermostat(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H113 Then Return False
        If CD.Manufacturer_Prod_Type <> &H4556 Then Return False
        If CD.Manufacturer_Prod_ID = 21556 Then Return True
        If CD.Manufacturer_Prod_ID = 21557 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Matches manufacturer 134 with product type 1 and product ID 38, all three together. A node
    ''' with manufacturer 134, type 1 and ID 3 fails here and is matched by a separate check further
    ''' down. Nothing returns False before ZWRoot is read.
    ''' </summary>
    Friend Shared Function IsAeonPanicButton(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 38 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same constants as the clsZWaveDevice overload. Unlike most clsDevicesInfo overloads
    ''' in this class, it reads the identifiers through ZWRoot rather than through the object's own
    ''' Manufacturer_* properties.
    ''' </summary>
    Friend Shared Function IsAeonPanicButton(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then
            If CD.ZWRoot.Manufacturer_Prod_Type = 1 And CD.ZWRoot.Manufacturer_Prod_ID = 38 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches only manufacturer 647 with product type 4 and product ID 113. Any other combination,
    ''' including the right product ID under another type, returns False.
    ''' </summary>
    Friend Shared Function IsIblinds(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 647 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 113 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Manufacturer 134 with product type 260 (&amp;H104) and product ID 56. This shares the
    ''' manufacturer of the neighbouring checks but uses a type none of them accepts, so those
    ''' checks and this one never match the same node.
    ''' </summary>
    Friend Shared Function IsAeonDoorBell(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 260 And zd.ZWRoot.Manufacturer_Prod_ID = 56 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Mirrors the clsZWaveDevice overload and likewise reads the identifiers through ZWRoot.
    ''' </summary>
    Friend Shared Function IsAeonDoorBell(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then
            If CD.ZWRoot.Manufacturer_Prod_Type = 260 And CD.ZWRoot.Manufacturer_Prod_ID = 56 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Product type may be 257 (&amp;H101), 513 (&amp;H201) or 1, and product ID must be 88 in
    ''' every case. The parentheses matter: And binds tighter than Or in Visual Basic, so without
    ''' them types 257 and 513 would pass with any product ID. For example, type 513 with ID 88
    ''' gives True, while type 513 with ID 3 gives False.
    ''' </summary>
    Friend Shared Function IsAeonKeyFob(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If (zd.ZWRoot.Manufacturer_Prod_Type = 257 Or zd.ZWRoot.Manufacturer_Prod_Type = 513 Or zd.ZWRoot.Manufacturer_Prod_Type = 1) And zd.ZWRoot.Manufacturer_Prod_ID = 88 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same grouping and constants as the clsZWaveDevice overload, again read through ZWRoot.
    ''' </summary>
    Friend Shared Function IsAeonKeyFob(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then
            If (CD.ZWRoot.Manufacturer_Prod_Type = 257 Or CD.ZWRoot.Manufacturer_Prod_Type = 513 Or CD.ZWRoot.Manufacturer_Prod_Type = 1) And CD.ZWRoot.Manufacturer_Prod_ID = 88 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Manufacturer 134, product type 1, product ID 3. This differs from the 134/1/38 check above
    ''' only in the product ID, so the two checks never both pass.
    ''' </summary>
    Friend Shared Function IsAeonMinimote(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 3 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer 271 with product type &amp;HD01 and product ID &amp;H2000. ID &amp;H2000 also
    ''' appears in the next checks, but under type &amp;H102, so a node never satisfies both.
    ''' </summary>
    Friend Shared Function IsFibaroSwipe(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 271 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &HD01 And zd.ZWRoot.Manufacturer_Prod_ID = &H2000 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same constants as the clsZWaveDevice overload, but read directly from the clsDevicesInfo
    ''' properties.
    ''' </summary>
    Friend Shared Function IsFibaroSwipe(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 271 Then
            If CD.Manufacturer_Prod_Type = &HD01 And CD.Manufacturer_Prod_ID = &H2000 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Type 258 is the decimal form of &amp;H102, the value the clsZWaveDevice overload uses, so
    ''' both overloads accept the same type with product IDs &amp;H1000, &amp;H2000 or &amp;H3000.
    ''' </summary>
    Friend Shared Function IsFibaroDimmer2(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 271 Then
            ' The parentheses keep the three product-ID alternatives together. Without them the
            ' type test would bind only to the first ID, and IDs &H1000 or &H3000 would pass under
            ' any type.
            If CD.Manufacturer_Prod_Type = 258 And (CD.Manufacturer_Prod_ID = &H2000 Or CD.Manufacturer_Prod_ID = &H1000 Or CD.Manufacturer_Prod_ID = &H3000) Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Shared Function IsFibaroDimmer2(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 271 Then
            ' Dimmer-2-English (Product ID 0x2000)
            ' Dimmer-2-Czech (Product ID 0x1000)
            ' Dimmer-2-Swedish (Product ID 0x3000)
            If zd.ZWRoot.Manufacturer_Prod_Type = &H102 And (zd.ZWRoot.Manufacturer_Prod_ID = &H2000 Or zd.ZWRoot.Manufacturer_Prod_ID = &H1000 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3000) Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Shared Function IsAeonMinimote(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 134 Then
            If CD.Manufacturer_Prod_Type = 1 And CD.Manufacturer_Prod_ID = 3 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches manufacturer &amp;H33F with product type 1 and product ID 1. The caller must pass a
    ''' device whose ZWRoot is set, because it is read straight away with no Nothing test.
    ''' </summary>
    Friend Shared Function IsAugustLockWithDoorSense(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &H33F) And (zd.ZWRoot.Manufacturer_Prod_ID = &H1) And (zd.ZWRoot.Manufacturer_Prod_Type = &H1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts manufacturer &amp;HC with any of five product IDs and either of two product types,
    ''' crossed freely. So &amp;H3035 with type &amp;H203, or ID &amp;H1 with type &amp;H4447, also
    ''' pass. Manufacturer &amp;H365 with product type and ID both 0 passes too. Every node accepted
    ''' by the &amp;HC checks for (&amp;H1, &amp;H203), (&amp;H3035, &amp;H4447) and
    ''' (&amp;H3036/&amp;H4036/&amp;H4037, &amp;H4447) below also passes here, so this check is the
    ''' widest of that group. The device must not be Nothing.
    ''' </summary>
    Friend Shared Function IsHSWX200(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And ((zd.ZWRoot.Manufacturer_Prod_ID = &H3035) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H3036) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H4036) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H4037) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H1)) And ((zd.ZWRoot.Manufacturer_Prod_Type = &H4447) Or (zd.ZWRoot.Manufacturer_Prod_Type = &H203)) Then
            Return True
        Else
            If (zd.ZWRoot.Manufacturer_ID = &H365) And (zd.ZWRoot.Manufacturer_Prod_ID = &H0) And (zd.ZWRoot.Manufacturer_Prod_Type = &H0) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Matches manufacturer &amp;HC, product ID 1 and product type &amp;H203, read directly from
    ''' clsDevicesInfo. Nothing returns False.
    ''' </summary>
    Friend Shared Function IsHSFC200(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If (CD.Manufacturer_ID = &HC) And (CD.Manufacturer_Prod_ID = &H1) And (CD.Manufacturer_Prod_Type = &H203) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same constants as the clsDevicesInfo overload, read through ZWRoot. This overload has no
    ''' Nothing test, so the device and its ZWRoot must be set.
    ''' </summary>
    Friend Shared Function IsHSFC200(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_ID = &H1) And (zd.ZWRoot.Manufacturer_Prod_Type = &H203) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Differs from the previous check only in product type (&amp;H202 instead of &amp;H203), so a
    ''' node matches at most one of the two.
    ''' </summary>
    Friend Shared Function IsHSFS100(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_ID = &H1) And (zd.ZWRoot.Manufacturer_Prod_Type = &H202) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Manufacturer &amp;HC, product ID &amp;HB, product type &amp;H201. The next check keeps the
    ''' same type and manufacturer and changes only the ID.
    ''' </summary>
    Friend Shared Function IsHSFLS100(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_ID = &HB) And (zd.ZWRoot.Manufacturer_Prod_Type = &H201) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Product ID &amp;HC happens to equal the manufacturer value &amp;HC, but it is compared
    ''' against the product ID field. This check and the previous one split type &amp;H201 by ID
    ''' alone.
    ''' </summary>
    Friend Shared Function IsHSFLS100G2(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_Type = &H201) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Uses the same three product IDs as the wider check above, but only with type &amp;H4447,
    ''' plus the manufacturer &amp;H365 case with type and ID both 0. Product ID &amp;H3036 with
    ''' type &amp;H203 therefore fails here but passes the wider check.
    ''' </summary>
    Friend Shared Function IsHSWD200orHSWX300(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And ((zd.ZWRoot.Manufacturer_Prod_ID = &H3036) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H4036) Or (zd.ZWRoot.Manufacturer_Prod_ID = &H4037)) And (zd.ZWRoot.Manufacturer_Prod_Type = &H4447) Then
            Return True
        Else
            If (zd.ZWRoot.Manufacturer_ID = &H365) And (zd.ZWRoot.Manufacturer_Prod_ID = &H0) And (zd.ZWRoot.Manufacturer_Prod_Type = &H0) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' A single combination: manufacturer &amp;HC, product ID &amp;H3035 and product type
    ''' &amp;H4447. It is disjoint from the previous check because that check does not list
    ''' &amp;H3035.
    ''' </summary>
    Friend Shared Function IsHSWS200(ByRef zd As clsZWaveDevice) As Boolean
        If (zd.ZWRoot.Manufacturer_ID = &HC) And (zd.ZWRoot.Manufacturer_Prod_ID = &H3035) And (zd.ZWRoot.Manufacturer_Prod_Type = &H4447) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Only manufacturer &amp;H84 and the product type are compared; the product ID is ignored, so
    ''' any ID under the four listed types passes. The Select Case has no Case Else, so any other
    ''' type drops out of the block and reaches Return False.
    ''' </summary>
    Friend Shared Function IsFortrezZSiren(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 787 ' &H313 "ZW-050"
                    Return True
                Case 785 ' &H311 "ZW-IN"
                    Return True
                Case 819 ' &H333 "ZW-050G2"
                    Return True
                Case 817 ' &H331  "ZW-IN-G2"
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same four types as the clsZWaveDevice overload, read directly from clsDevicesInfo.
    ''' </summary>
    Friend Shared Function IsFortrezZSiren(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 787 ' &H313 "ZW-050"
                    Return True
                Case 785 ' &H311 "ZW-IN"
                    Return True
                Case 819 ' &H333 "ZW-050G2"
                    Return True
                Case 817 ' &H331  "ZW-IN-G2"
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' An instance function rather than Shared. It compares only the product type against four
    ''' values and ignores the product ID. The four types here and the four in the next check form
    ''' disjoint sets, so a node passes at most one of the two.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_Original(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 531 '&H213 "ZW-WV01" 
                    Return True
                Case 563 '&H233    "ZW-WV01-G1"
                    Return True
                    'There are not ORIGINAL ZW-WV02!  Only ZW-WV01
                Case 529 ' "ZW-WV01C"
                    Return True
                Case 561 ' "ZW-WV01C-G2"
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same type list as the clsZWaveDevice overload, read directly from clsDevicesInfo.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_Original(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 531 '&H213 "ZW-WV01" 
                    Return True
                Case 563 '&H233    "ZW-WV01-G1"
                    Return True
                    'There are not ORIGINAL ZW-WV02!  Only ZW-WV01
                Case 529 ' "ZW-WV01C"
                    Return True
                Case 561 ' "ZW-WV01C-G2"
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Accepts product types 579 (&amp;H243), 595 (&amp;H253), 577 (&amp;H241) and 593 (&amp;H251)
    ''' under manufacturer &amp;H84, whatever the product ID. None of these values is in the
    ''' preceding check's list.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_New(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 579 ' Z03E0 "ZW-WV01" 
                    Return True
                Case 595 ' Z03E0 "ZW-WV01-G1" 
                    Return True
                    'There are not "New" ZW-WV02!  Only ZW-WV01G
                Case 577 ' Z03E0 "ZW-WV01C"
                    Return True
                Case 593 ' Z03E0 "ZW-WV01C-G1" 
                    Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same four types as the clsZWaveDevice overload, read directly from the clsDevicesInfo
    ''' properties.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_New(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 579 ' Z03E0 "ZW-WV01" 
                    Return True
                Case 595 ' Z03E0 "ZW-WV01-G1" 
                    Return True
                    'There are not "New" ZW-WV02!  Only ZW-WV01G
                Case 577 ' Z03E0 "ZW-WV01C"
                    Return True
                Case 593 ' Z03E0 "ZW-WV01C-G1" 
                    Return True
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Manufacturer &amp;H173 or &amp;HC, each with product type 3 and product ID 2. Because of the
    ''' separate nested Ifs, the Or is decided before the type and ID are tested. The device and its
    ''' ZWRoot must be set.
    ''' </summary>
    Friend Function IsLeakGopher(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = &H173 Or zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H3 And zd.ZWRoot.Manufacturer_Prod_ID = &H2 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads the identifiers through ZWRoot, like the clsDevicesInfo overloads near the top. The
    ''' object passed in must not be Nothing.
    ''' </summary>
    Friend Function IsLeakGopher(ByRef CD As clsDevicesInfo) As Boolean
        If CD.ZWRoot.Manufacturer_ID = &H173 Or CD.ZWRoot.Manufacturer_ID = &HC Then
            If CD.ZWRoot.Manufacturer_Prod_Type = &H3 And CD.ZWRoot.Manufacturer_Prod_ID = &H2 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Its eight cases are exactly the union of the two preceding valve checks. It returns True
    ''' precisely when one of them would, and the product ID is again ignored.
    ''' </summary>
    Friend Function IsFortrezZValve_Any(ByRef zd As clsZWaveDevice) As Boolean
        ' Fortrez Z-ValvePM should NOT be considered a "Thermostat" device. 
        ' All Fortrez Z-Valve devices should report as SWITCH Binary only
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 531 '&H213 "ZW-WV01" 
                    Return True
                Case 563 '&H233    "ZW-WV01-G1"
                    Return True
                    'There are not ORIGINAL ZW-WV02!  Only ZW-WV01
                Case 529 ' "ZW-WV01C"
                    Return True
                Case 561 ' "ZW-WV01C-G2"
                    Return True
                Case 579 ' Z03E0 "ZW-WV01" 
                    Return True
                Case 595 ' Z03E0 "ZW-WV01-G1" 
                    Return True
                    'There are not "New" ZW-WV02!  Only ZW-WV01
                Case 577 ' Z03E0 "ZW-WV01C"
                    Return True
                Case 593 ' Z03E0 "ZW-WV01C-G2" 
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same eight product types as the clsZWaveDevice overload, read directly from clsDevicesInfo.
    ''' </summary>
    Friend Function IsFortrezZValve_Any(ByRef CD As clsDevicesInfo) As Boolean
        ' Fortrez Z-ValvePM should NOT be considered a "Thermostat" device. 
        ' All Fortrez Z-Valve devices should report as SWITCH Binary only
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 531 '&H213 "ZW-WV01" 
                    Return True
                Case 563 '&H233    "ZW-WV01-G1"
                    Return True
                    'There are not ORIGINAL ZW-WV02!  Only ZW-WV01
                Case 529 ' "ZW-WV01C"
                    Return True
                Case 561 ' "ZW-WV01C-G2"
                    Return True
                Case 579 ' Z03E0 "ZW-WV01" 
                    Return True
                Case 595 ' Z03E0 "ZW-WV01-G1" 
                    Return True
                    'There are not "New" ZW-WV02!  Only ZW-WV01
                Case 577 ' Z03E0 "ZW-WV01C"
                    Return True
                Case 593 ' Z03E0 "ZW-WV01C-G2" 
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Selects on product ID first and product type second, the reverse of the valve checks. ID 532
    ''' (&amp;H214) passes only with type 81 (&amp;H51). IDs &amp;H20A, &amp;H212 and &amp;H216 pass
    ''' with type &amp;H13 or &amp;H53. IDs &amp;H213 and &amp;H215 have empty cases, so like any
    ''' unlisted ID they reach Return False. The device must not be Nothing.
    ''' </summary>
    Friend Function IsFortrezZWaterSensor_WWA01(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case 532    '"WWA-01-G1"
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case 81 '&H51 "ZW-WWA-01-G1"
                            Return True
                        Case Else

                    End Select
                ' Worked case: ID &H212 with type &H53 returns True. ID &H212 with type &H51 lands
                ' in the inner Case Else, leaves both Selects and returns False.
                Case &H20A, &H212, &H216
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H13 '"ZW-WWA-01"
                            Return True
                        Case &H53 '"ZW-WWA-01-OLD"
                            Return True
                        Case Else
                    End Select
                Case &H213
                Case &H215
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same nested ID-then-type logic as the clsZWaveDevice overload, reading the clsDevicesInfo
    ''' properties directly. The object must not be Nothing.
    ''' </summary>
    Friend Function IsFortrezZWaterSensor_WWA01(ByRef CD As clsDevicesInfo) As Boolean
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_ID
                Case 532    '"WWA-01-G1"
                    Select Case CD.Manufacturer_Prod_Type
                        Case 81 '&H51 "ZW-WWA-01-G1"
                            Return True
                        Case Else

                    End Select
                Case &H20A, &H212, &H216
                    Select Case CD.Manufacturer_Prod_Type
                        Case &H13 '"ZW-WWA-01"
                            Return True
                        Case &H53 '"ZW-WWA-01-OLD"
                            Return True
                        Case Else
                    End Select
                Case &H213
                Case &H215
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' ID &amp;H10A passes only with type &amp;H61. ID &amp;H10C passes with type &amp;H23 or
    ''' &amp;H63. ID &amp;H10A is also used by the multi-I/O check below, but with different types,
    ''' so the two checks never match the same node.
    ''' </summary>
    Friend Function IsFortrezZWaterSensor_WWA02(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case &H10A    '"WWS-02" & "WWA-02"
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H61 '"ZW-WWA-02"
                            Return True
                        Case Else
                    End Select
                Case &H10C    '"WWS-02" with Heatsink
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H23 '"Z03WST01"
                            Return True
                        Case &H63 '"ZW-WWA-02"
                            Return True
                        Case Else

                    End Select
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Mirrors the clsZWaveDevice overload, reading the clsDevicesInfo properties directly.
    ''' </summary>
    Friend Function IsFortrezZWaterSensor_WWA02(ByRef CD As clsDevicesInfo) As Boolean
        If CD.Manufacturer_ID = &H84 Then
            Select Case CD.Manufacturer_Prod_ID
                Case &H10A    '"WWS-02" & "WWA-02"
                    Select Case CD.Manufacturer_Prod_Type
                        Case &H61 '"ZW-WWA-02"
                            Return True
                        Case Else
                    End Select
                Case &H10C    '"WWS-02" with Heatsink
                    Select Case CD.Manufacturer_Prod_Type
                        Case &H23 '"Z03WST01"
                            Return True
                        Case &H63 '"ZW-WWA-02"
                            Return True
                        Case Else

                    End Select
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Product ID must be &amp;H10A, with one of six product types in the &amp;H421 to &amp;H443
    ''' range. None of these types is among those the previous check pairs with &amp;H10A.
    ''' </summary>
    Friend Function IsFortrezZMIMO(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case &H10A
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H423 '"Z03MIMO"
                            Return True
                        Case &H433 '"ZW-MIMO-G1"
                            Return True
                        Case &H443 '"ZW-MIMO-G2"
                            Return True
                        Case &H421 '"Z03MIMOLED"
                            Return True
                        Case &H431 '"ZW-MIMOLED-G1"
                            Return True
                        Case &H441 '"ZW-MIMOLED-G2"
                            Return True
                    End Select
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Only the manufacturer and the two product types &amp;H123 and &amp;H121 are compared; any
    ''' product ID passes.
    ''' </summary>
    Friend Function IsFortrezZ_DWS01(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case &H123 ' Fortrez_Z-Wave_Smart_Dry_Contact_ZW012 =Z03DWS01= Fortrez_WS01 =ZDWS01 =ZDWS01-G1
                    Return True
                Case &H121 '  Fortrez_Z-Wave_Smart_Dry_Contact_ZW012_AC =Z03DWS01-AC= Fortrez_WS01-AC =ZDWS01-AC =ZDWS01-AC-G1
                    Return True
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H60 or &amp;H70, with product ID 1 and product type 6. A node with
    ''' manufacturer &amp;H60, type 6 and ID 1 also satisfies the later check for that exact
    ''' identity, so both return True for it.
    ''' </summary>
    Friend Function IsHomeManageablesTempHumidity(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H60 Or zd.ZWRoot.Manufacturer_ID = &H70 Then
            If zd.ZWRoot.Manufacturer_Prod_ID = &H1 And zd.ZWRoot.Manufacturer_Prod_Type = &H6 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same rule as the clsZWaveDevice overload, with explicit False branches, read directly from
    ''' clsDevicesInfo.
    ''' </summary>
    Friend Function IsHomeManageablesTempHumidity(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H60 Or CD.Manufacturer_ID = &H70 Then
            If CD.Manufacturer_Prod_ID = &H1 And CD.Manufacturer_Prod_Type = &H6 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H59 with product type 3 and product ID 1. The next check swaps the two
    ''' values (type 1, ID 3), so each node is told apart by which field holds which number.
    ''' </summary>
    Friend Shared Function IsHorstmann_HRT4ASRZW_Receiver(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H59 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Shared Function IsHorstmann_HRT4ZW_Transmitter(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H59 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 3 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Two manufacturer IDs, &amp;H1E and &amp;HC, are tested in separate blocks, each requiring
    ''' product type 2 and product ID 1. Either block can return True, and a node matching neither
    ''' falls through to False.
    ''' </summary>
    Friend Shared Function IsHSM100(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H1E Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' A single identity: manufacturer &amp;H84, product type &amp;H463, product ID &amp;H205. It
    ''' is separate from the &amp;H10A product-ID check above, so the two never match the same node.
    ''' </summary>
    Friend Shared Function IsMIMO(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H84 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H463 And zd.ZWRoot.Manufacturer_Prod_ID = &H205 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Any node whose manufacturer is &amp;H6C passes, regardless of its product type or ID.
    ''' </summary>
    Friend Shared Function IsSchlage(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H6C Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Manufacturer &amp;H1E with product type 4 and product ID 1. This is exactly the first branch
    ''' of the clsZWaveDevice check that follows, so a node with that identity passes both.
    ''' </summary>
    Friend Shared Function IsEZMotionPlug(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1E Then
            If CD.Manufacturer_Prod_Type = 4 And CD.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same two-manufacturer pattern as the type-2 check above (&amp;H1E or &amp;HC), but with
    ''' product type 4 and product ID 1.
    ''' </summary>
    Friend Shared Function IsHSM200(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H1E Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' An instance function. The decimals 30 and 12 equal &amp;H1E and &amp;HC, so it accepts the
    ''' same identities as the Shared clsZWaveDevice overload. Both failing paths return False.
    ''' </summary>
    Friend Function IsHSM200(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 30 Or CD.Manufacturer_ID = 12 Then
            If CD.Manufacturer_Prod_ID = 1 And CD.Manufacturer_Prod_Type = 4 Then
                Return True
            End If
        Else
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Takes the manufacturer and product type from clsDevicesInfo but the product ID through
    ''' ZWRoot, so both must be populated for a match.
    ''' </summary>
    Friend Shared Function IsHSM100(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1E Then
            If CD.Manufacturer_Prod_Type = 2 And CD.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        If CD.Manufacturer_ID = &HC Then
            If CD.Manufacturer_Prod_Type = 2 And CD.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H115 with product type &amp;H110 from clsDevicesInfo and product ID 1 from
    ''' ZWRoot.
    ''' </summary>
    Friend Shared Function IsZUNO(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H115 Then
            If CD.Manufacturer_Prod_Type = &H110 And CD.ZWRoot.Manufacturer_Prod_ID = 1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Narrows the type-2/ID-1 identity of manufacturers &amp;H1E and &amp;HC to three application
    ''' versions. The empty Then blocks act as guards that let execution continue only when the
    ''' condition holds. For example, type 2, ID 1 with _App equal to 1.01 returns True, while _App
    ''' 1.03 or 2 returns False. Only exact equality with 1, 1.01 or 1.02 counts.
    ''' </summary>
    Friend Shared Function IsHSM100WithoutCCVersion(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1E Or CD.Manufacturer_ID = &HC Then
        Else
            Return False
        End If
        If (CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 1) Then
        Else
            Return False
        End If
        'Return True for the application versions without CC Version support
        If CD.Node_Version_Info._App = 1 Then Return True
        If CD.Node_Version_Info._App = 1.01 Then Return True
        If CD.Node_Version_Info._App = 1.02 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer 5 with product type &amp;H5045 and product ID &amp;H653; every other
    ''' combination returns False.
    ''' </summary>
    Friend Shared Function IsIntermaticPE653(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 5 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H5045 And zd.ZWRoot.Manufacturer_Prod_ID = &H653 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same constants as the clsZWaveDevice overload, read directly from clsDevicesInfo.
    ''' </summary>
    Friend Shared Function IsIntermaticPE653(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 5 Then
            If CD.Manufacturer_Prod_Type = &H5045 And CD.Manufacturer_Prod_ID = &H653 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Like the type-2 check above for manufacturers &amp;H1E and &amp;HC, but with product ID 2
    ''' instead of 1, so a node passes at most one of the two.
    ''' </summary>
    Friend Shared Function IsHSM101(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H1E Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        If zd.ZWRoot.Manufacturer_ID = &HC Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Mirrors the clsZWaveDevice overload, reading the clsDevicesInfo properties directly.
    ''' </summary>
    Friend Shared Function IsHSM101(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1E Then
            If CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        If CD.Manufacturer_ID = &HC Then
            If CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H60 with product type &amp;H101 and product ID 1.
    ''' </summary>
    Friend Shared Function IsEverSpringSP103(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H60 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H101 And zd.ZWRoot.Manufacturer_Prod_ID = &H1 Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Shared Function IsEverSpringSP103(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H60 Then
            If CD.Manufacturer_Prod_Type = &H101 And CD.Manufacturer_Prod_ID = &H1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Only the manufacturer (&amp;H60) and product type &amp;HB are checked, so every product ID
    ''' under that type passes.
    ''' </summary>
    Friend Shared Function IsEverSpringST812(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H60 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &HB Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H27A, product type &amp;HA000 or &amp;H7000, and product ID &amp;HA00A.
    ''' </summary>
    Friend Shared Function IsZOOZZen16OrZen17(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H27A Then
            If (zd.ZWRoot.Manufacturer_Prod_Type = &HA000 Or zd.ZWRoot.Manufacturer_Prod_Type = &H7000) And zd.ZWRoot.Manufacturer_Prod_ID = &HA00A Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts product ID &amp;HA004 as well as &amp;HA00A under the same types. Every node that
    ''' passes the preceding check therefore also passes this one; only ID &amp;HA004 tells them
    ''' apart.
    ''' </summary>
    Friend Shared Function IsZOOZZen20(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H27A Then
            If (zd.ZWRoot.Manufacturer_Prod_Type = &HA000 Or zd.ZWRoot.Manufacturer_Prod_Type = &H7000) And (zd.ZWRoot.Manufacturer_Prod_ID = &HA00A Or zd.ZWRoot.Manufacturer_Prod_ID = &HA004) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H60 with product type 6 and product ID 1. This is the same identity the
    ''' temperature/humidity check accepts for manufacturer &amp;H60.
    ''' </summary>
    Friend Shared Function IsEverSpringST814(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H60 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H6 And zd.ZWRoot.Manufacturer_Prod_ID = &H1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer &amp;H138, product type 1, product ID 2; the next check differs only in using
    ''' product ID 1.
    ''' </summary>
    Friend Shared Function IsFirstAlertSmokeCO(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H138 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H1 And zd.ZWRoot.Manufacturer_Prod_ID = &H2 Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Shared Function IsFirstAlertSmoke(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H138 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H1 And zd.ZWRoot.Manufacturer_Prod_ID = &H1 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Masking with &amp;HFF00 keeps only the high byte of the product type. For example, type
    ''' &amp;H0702 becomes &amp;H700 and passes whatever its low byte. A high byte not in the list
    ''' falls back on command classes: True only when ZWRoot reports its classes as present and
    ''' includes SCENE_CONTROLLER_CONF. Any other manufacturer returns False.
    ''' </summary>
    Friend Shared Function IsLevitonWallController(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = &H1D Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type And &HFF00
                Case &H700 ' Setpoint and mode
                    Return True
                Case &H800 ' Fan and mode
                    Return True
                Case &H900 ' Energy metering
                    Return True
                Case &HD00 'In enrollment mode
                    Return True
                Case &H1100 'Support muliti channel
                    Return True
                Case &H1200 'Dual Switch
                    Return True
                Case &H1300 'Support muliti channel
                    Return True
            End Select

            ' Without the Classes_Present test, CheckClass would run against a class list that has
            ' not been filled in. With it, a node whose classes are unknown is reported False.
            If zd.ZWRoot.Classes_Present Then
                If zd.ZWRoot.CheckClass(CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' An instance function, because the fallback needs MyNetwork(). MyNetwork() must return an
    ''' object whose Classes_Present reports true for CD.Node_ID before the clsDevicesInfo class
    ''' list is consulted. If MyNetwork() returns Nothing, the fallback yields False. The masked
    ''' product-type cases are decided before MyNetwork() is called.
    ''' </summary>
    Friend Function IsLevitonWallController(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H1D Then
            Select Case CD.Manufacturer_Prod_Type And &HFF00
                Case &H700 ' Setpoint and mode
                    Return True
                Case &H800 ' Fan and mode
                    Return True
                Case &H900 ' Energy metering
                    Return True
                Case &HD00 'In enrollment mode
                    Return True
                Case &H1100 'Support muliti channel
                    Return True
                Case &H1200 'Dual Switch
                    Return True
                Case &H1300 'Support muliti channel
                    Return True
            End Select

            If MyNetwork() IsNot Nothing AndAlso MyNetwork().Classes_Present(CD.Node_ID) Then
                If CD.CheckClass(CommandClasses.Types.SCENE_CONTROLLER_CONF) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only manufacturer 1 and product type &amp;H4952 are required; the product ID is not
    ''' examined, so every ID under that type passes.
    ''' </summary>
    Friend Shared Function IsACTZIR000(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 1 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H4952 Then Return False

        Return True
    End Function
#End Region

    ''' <summary>
    ''' An ordered filter where the first decisive test wins. A parent needs a valid node ID. A
    ''' child that is not a parent is rejected. Unknown identities with ASSOCIATION, controllers
    ''' that are not scene controllers, and non-listening battery nodes are excluded. Any switch
    ''' class then returns True. Otherwise the node needs a local root, must not be flagged
    ''' IgnorantNonListener, and must be listening.
    ''' </summary>
    Friend Function IsPollable(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False 'cant poll what isnt there

        ' A device that is neither PARENT nor CHILD skips both tests and continues to the ZWData
        ' check.
        If zd.PARENT Then
            If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return False
        Else
            If zd.CHILD Then Return False 'Children without Nodes ARE not pollable
        End If

        If (zd.ZWData Is Nothing) Then Return False

        ' Manufacturer -1 with product type and ID 0 is the identity of a node whose identifiers
        ' were never filled in. Such a node is excluded only if it has the ASSOCIATION class;
        ' without it, the node continues through the remaining tests.
        If (zd.ZWRoot.Manufacturer_ID = -1) And (zd.ZWRoot.Manufacturer_Prod_Type = 0) And (zd.ZWRoot.Manufacturer_Prod_ID = 0) Then
            If zd.ZWRoot.CheckClass(CommandClasses.Types.ASSOCIATION) Then Return False
        End If

        'Controllers are only polled when they are known scene controllers
        If ((zd.ZWRoot.Node_Type = GenericDevices.Types.STATIC_CONTROLLER) Or (zd.ZWRoot.Node_Type = GenericDevices.Types.GENERIC_CONTROLLER)) And Not (IsCooperSceneController(zd) Or IsLevitonWallController(zd)) Then Return False

        'Battery devices that are not listening are not polled
        If zd.ZWRoot.CheckClass(CommandClasses.Types.BATTERY) And Not zd.API.IsListening(zd.Node_ID) Then Return False

        ' These switch tests run before the local-root and listening checks. So a mains switch
        ' that is not currently listening (it has no BATTERY class) still returns True here.
        If zd.ZWRoot.CheckClass(CommandClasses.Types.MULTILEVEL_SWITCH) Then Return True
        If zd.ZWRoot.CheckClass(CommandClasses.Types.BINARY_SWITCH) Then Return True
        If zd.ZWRoot.CheckClass(CommandClasses.Types.BINARY_TOGGLE_SWITCH) Then Return True
        If zd.ZWRoot.CheckClass(CommandClasses.Types.MULTILEVEL_TOGGLE_SWITCH) Then Return True

        ' From here on, only non-switch nodes are considered. Each of the next three lines can
        ' reject the node before THERMOSTAT_MODE is tested.
        If zd.API.LocalRoot(zd.Node_ID) Is Nothing Then Return False
        If zd.ZWRoot.IgnorantNonListener Then Return False
        If zd.API.IsListening(zd.Node_ID) = False Then Return False
        ' A thermostat-mode node that passed the root and listening checks is pollable even
        ' without BASIC.
        If zd.ZWRoot.CheckClass(CommandClasses.Types.THERMOSTAT_MODE) Then Return True
        ' The unknown-identity branch and the final line both return True, so every node that
        ' reaches this point is pollable whatever its remaining classes.
        If zd.ZWRoot.CheckClass(CommandClasses.Types.BASIC) = False Then
            If (zd.ZWRoot.Manufacturer_ID = -1) And (zd.ZWRoot.Manufacturer_Prod_Type = 0) And (zd.ZWRoot.Manufacturer_Prod_ID = 0) Then Return True
        End If
        Return True
    End Function
    ''' <summary>
    ''' Only child devices qualify, and the decision rests on the CommandClass of the child's
    ''' ZWData, which must be set. A parent node always returns False here, even if it supports
    ''' SCENE_CONTROLLER_CONF.
    ''' </summary>
    Friend Shared Function IsSceneControllerButton(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.CHILD = False Then Return False

        If zd.ZWData.CommandClass = CommandClasses.Types.SCENE_CONTROLLER_CONF Then Return True
        Return False
    End Function
    ''' <summary>
    ''' The root-level counterpart of the previous check: a child returns False, and a non-child
    ''' needs a ZWRoot whose class list contains SCENE_CONTROLLER_CONF. A node and its button
    ''' children are therefore never both accepted by the same one of these two checks.
    ''' </summary>
    Friend Shared Function IsSceneController(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.CHILD Then Return False
        If zd.ZWRoot Is Nothing Then Return False

        If zd.ZWRoot.CheckClass(CommandClasses.Types.SCENE_CONTROLLER_CONF) Then Return True
        Return False
    End Function

End Class
End Namespace
