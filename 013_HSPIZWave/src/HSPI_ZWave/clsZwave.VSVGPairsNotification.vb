' Builds the value-to-text and value-to-image tables that HomeSeer uses to display one Z-Wave
' device reporting through the Notification command class. The single method below chooses a table
' from the command class version, the manufacturer, product type and product IDs in zd.ZWRoot,
' helper tests such as IsFirstAlertSmoke and IsHSM200, and the notification type and event list in
' zd.ZWData. Each entry is a new VSPair or VGPair passed to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil under zd.dvRef, so those helpers hold the resulting state.
' Version 1 devices, and version 2 devices from four listed manufacturers, return early. All other
' devices continue into a shared block that sets display flags, adds OK and Unknown Event entries
' and then adds entries per notification type.
Imports HomeSeerAPI
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Web

Namespace HSPI_ZWave
Partial Friend Class clsZwave

	''' <summary>
	''' Takes the device record whose status tables are built. zd is read and has its MISC flags
	''' changed, but is never reassigned. Each number written into a pair is the device value at
	''' which HomeSeer shows that text or image, so changing a number here changes how a reported
	''' value is displayed, not what the device sends.
	''' </summary>
	Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_NOTIFICATION(ByRef zd As clsZWaveDevice)

		' A Nothing device record ends the call before any pair is written.
		If zd Is Nothing Then Exit Sub
        ' Only devices flagged as parent or child get pairs. A record with both flags False
        ' returns here untouched, and its MISC flags are not changed either.
        If zd.PARENT = False And zd.CHILD = False Then Exit Sub

        ' p and g are reused for every entry. Each entry starts from a New instance before its
        ' fields are set, so no range, offset or render setting carries over from the previous
        ' pair.
        Dim p As HomeSeerAPI.VSVGPairs.VSPair
        Dim g As HomeSeerAPI.VSVGPairs.VGPair

        ' Versions 2 and below, including 0, go through the manufacturer tables first. Version 1
        ' and lower always return from inside this block. A version 2 device that matches none of
        ' the four manufacturer checks adds a Reset button and a No Notification entry, then falls
        ' out of this If into the shared block below. That is the same path every device above
        ' version 2 takes directly.
        If zd.ZWData.CommandClass_Version <= 2 Then

            ' Manufacturer 59 lock: a fixed table of single values plus one range. The event list
            ' and notification type are not consulted at all in this branch.
            If zd.ZWRoot.Manufacturer_ID = 59 Then

                ' ZWave Products USA - model - Z Wave Commercial Grade Deadbolt Lock
                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' -1 marks a bad data frame and lies below every other value in this table, so it
                ' cannot share a number with any lock event.
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = -1
                p.Status = "(Bad Data Frame Received)"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' 20 is the generic user-code text. It sits one past the range below, which ends
                ' at 19, so the single value and the range never overlap.
                p.Value = 20
                p.Status = "User Code Entered"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' Range 1..19 with IncludeValues True puts the value between the prefix and
                ' suffix, e.g. 7 reads "User Code 7 Entered". No ValueOffset is set here, unlike
                ' the lock ranges further down.
                p.PairType = VSVGPairs.VSVGPairType.Range
                p.RangeStart = 1
                p.RangeEnd = 19
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Entered"
                p.IncludeValues = True
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' 144 Lock Busy is passed to the helper here and again as the last entry of this
                ' branch, with the same text both times.
                p.Value = 144
                p.Status = "Lock Busy"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 48
                ' Factory Reset, Tamper Lock-Out and New Master Code Set sit at 48, 96 and 112,
                ' each outside the 1..20 user-code block.
                p.Status = "Factory Reset"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 96
                p.Status = "Tamper Lock-Out"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 112
                p.Status = "New Master Code Set"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 144
                p.Status = "Lock Busy"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ' Returning here keeps this lock out of the shared OK and Unknown Event entries,
                ' the display-flag changes and the per-type tables below.
                Exit Sub
            ElseIf zd.ZWRoot.Manufacturer_ID = 144 Then

                ' EverSpring Addon Technologies (Wuxi) Co - model  ST814 - Z-Wave Door Lock

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' Manufacturer 144 lock: single values 17..27 for lock and unlock sources and
                ' 161..169 for keypad and battery alarms. Four 30-wide ranges cover per-user
                ' events, each in its own hundred-block.
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 17
                p.Status = "Locked by Button INCOMPLETE"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 18
                p.Status = "Locked by Button"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 501..530 with ValueOffset 500, one below RangeStart, so RangeStart minus offset
                ' is 1 and RangeEnd minus offset is 30. The Programmed, Removed and
                ' scheduled-access ranges below repeat this layout at 600, 700 and 800.
                p.RangeStart = 501
                p.RangeEnd = 530
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Entered"
                p.IncludeValues = True
                p.ValueOffset = 500
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 1 is a separate generic "User Code Entered" far below the 501 range, so
                ' both the generic and per-user reports have their own text.
                p.Value = 1
                p.Status = "User Code Entered"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 21
                p.Status = "Locked by Lever"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 22
                p.Status = "Unlocked by Lever"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                ' Lock and unlock sources come in adjacent numbers: 21/22 by lever and 24/25 by
                ' Z-Wave. 23 and 26 are separate entries before the locked states 24 and 27.
                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 23
                p.Status = "Locked by Z-Wave INCOMPLETE"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 24
                p.Status = "Locked by Z-Wave"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 25
                p.Status = "Unlocked by Z-Wave"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 26
                p.Status = "Auto Lock INCOMPLETE"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 27
                p.Status = "Auto Locked"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 601..630 less offset 600 again gives 1..30, the same user block as Entered but
                ' with the Programmed suffix.
                p.RangeStart = 601
                p.RangeEnd = 630
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Programmed"
                p.IncludeValues = True
                p.ValueOffset = 600
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 701..730 less offset 700 gives 1..30 for removed codes.
                p.RangeStart = 701
                p.RangeEnd = 730
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Removed"
                p.IncludeValues = True
                p.ValueOffset = 700
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 161
                p.Status = "Three Failures at Keypad"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 801..830 less offset 800 gives 1..30. The suffix is empty, so the text ends
                ' right after the value that follows the colon in the prefix.
                p.RangeStart = 801
                p.RangeEnd = 830
                p.RangeStatusPrefix = "Invalid Scheduled Access Attempt by User Code: "
                p.RangeStatusSuffix = ""
                p.IncludeValues = True
                p.ValueOffset = 800
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Battery alarms run 167, 168, 169 from low to too low to operate, next to the 161
                ' keypad-failure entry.
                p.Value = 167
                p.Status = "Low Battery"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 168
                p.Status = "VERY Low Battery"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 169
                p.Status = "Battery TOO LOW To Operate Lock"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ' Same early return as the other manufacturer tables.
                Exit Sub

            ElseIf zd.ZWRoot.Manufacturer_ID = 265 And zd.ZWRoot.Manufacturer_Prod_Type = 8198 Or zd.ZWRoot.Manufacturer_ID = 297 Then
                ' Yale or KEYMITSSTAR - model # ZWAED3  or  ZWAEF

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' The ElseIf condition above reads as (ID 265 And product type 8198) Or ID 297,
                ' because And binds tighter than Or in VB. Any product of manufacturer 297 lands
                ' here whatever its product type. VB's And and Or evaluate every operand.
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Manual and Z-Wave lock states come in pairs one apart: 111 locked and 110
                ' unlocked manually, 121 and 120 by Z-Wave. 131 is auto lock and 140 the jammed
                ' motor.
                p.Value = 111
                p.Status = "Locked Manually"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 110
                p.Status = "Unlocked Manually"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 121
                p.Status = "Locked by Z-Wave"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 120
                p.Status = "Unlocked by Z-Wave"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 131
                p.Status = "Auto Locked"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 140
                p.Status = "Deadbolt Motor Jammed"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' 150, 160, 170, 180 and 190 each hold one condition. The battery entries are
                ' added worst-first, 180 then 170 then 160.
                p.Value = 150
                p.Status = "RF Module Power Cycled"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 180
                p.Status = "Battery TOO LOW To Operate Lock"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 170
                p.Status = "Battery Level Critical"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 160
                p.Status = "Battery is Low"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 190
                p.Status = "Tamper Alarm"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' Value 1 is the generic user-code text and lies below every range in this branch,
                ' the lowest of which starts at 1000.
                p.Value = 1
                p.Status = "User Code Entered"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' This range is 101 values wide and its offset 1001 is one above RangeStart.
                ' RangeStart minus offset is therefore -1 and RangeEnd minus offset is 99. The
                ' three ranges below each use an offset one below their start, giving 1..50.
                p.RangeStart = 1000
                p.RangeEnd = 1100
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Entered"
                p.IncludeValues = True
                p.ValueOffset = 1001
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 2001..2050 less offset 2000 gives 1..50 for programmed codes.
                p.RangeStart = 2001
                p.RangeEnd = 2050
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Programmed"
                p.IncludeValues = True
                p.ValueOffset = 2000
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 3001..3050 less offset 3000 gives 1..50 for removed codes.
                p.RangeStart = 3001
                p.RangeEnd = 3050
                p.RangeStatusPrefix = "User Code "
                p.RangeStatusSuffix = " Removed"
                p.IncludeValues = True
                p.ValueOffset = 3000
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                ' 4001..4050 less offset 4000 gives 1..50. The prefix begins with "Duplicate" and
                ' the suffix is " Error".
                p.RangeStart = 4001
                p.RangeEnd = 4050
                p.RangeStatusPrefix = "Duplicate User Code "
                p.RangeStatusSuffix = " Error"
                p.IncludeValues = True
                p.ValueOffset = 4000
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ' Same early return as the other manufacturer tables.
                Exit Sub

            ElseIf zd.ZWRoot.Manufacturer_ID = 134 And zd.ZWRoot.Manufacturer_Prod_Type = 2 Then
                ' GoControl W5816 Water Valve
                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                ' Manufacturer 134, product type 2: every value from 1 to 255 shows the same text
                ' "Tamper Switch Alarm". IncludeValues is False and the suffix is empty, so the
                ' number never appears in the status.
                p.PairType = VSVGPairs.VSVGPairType.Range
                p.RangeStart = 1
                p.RangeEnd = 255
                p.RangeStatusPrefix = "Tamper Switch Alarm"
                p.RangeStatusSuffix = ""
                p.IncludeValues = False
                p.ValueOffset = 0
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                ' 0 is the idle OK state and sits outside the 1..255 range, so the two entries do
                ' not overlap.
                p.Value = 0.0
                p.Status = "OK"
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ' A Control pair at the same value 0 is rendered as a Reset Notifications button
                ' at row 1, column 1. Its value matches the OK status pair just above.
                p = New VSVGPairs.VSPair(ePairStatusControl.Control)
                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                p.Value = 0.0
                p.Status = "Reset Notifications"
                p.Render = Enums.CAPIControlType.Button
                p.Render_Location.Row = 1
                p.Render_Location.Column = 1
                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ' Same early return as the other manufacturer tables.
                Exit Sub

            Else
                ' Version 2 fallback: a Reset button and a 0 No Notification entry, with no Exit
                ' Sub. Control leaves the whole version If and also picks up the display flags,
                ' the 0 OK entry, the 254 entry and the per-type tables. The status helper thus
                ' receives two pairs for value 0, No Notification first and OK second.
                If zd.ZWData.CommandClass_Version = 2 Then
                    p = New VSVGPairs.VSPair(ePairStatusControl.Control)
                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                    p.Value = 0.0
                    p.Status = "Reset Notifications"
                    p.Render = Enums.CAPIControlType.Button
                    p.Render_Location.Row = 1
                    p.Render_Location.Column = 1
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                    p.Value = 0
                    p.Status = "No Notification"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                ElseIf zd.ZWData.CommandClass_Version < 2 Then
                    ' Version 1 and below: the same button and 0 entry, then one of three
                    ' device-specific tables. The early return at the end of this branch means
                    ' none of the shared entries below are added.
                    p = New VSVGPairs.VSPair(ePairStatusControl.Control)
                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                    p.Value = 0.0
                    p.Status = "Reset Notifications"
                    p.Render = Enums.CAPIControlType.Button
                    p.Render_Location.Row = 1
                    p.Render_Location.Column = 1
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                    p.Value = 0
                    p.Status = "No Notification"
                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                    ' First Alert smoke and smoke/CO detectors. Values pack a notification type in
                    ' the whole part and a level in three decimals, matching the "Notification
                    ' Type.Level=" ranges below. For example, 1.255 is type 1 at level 255 and 1.0
                    ' is type 1 at level 0, the silenced form. Both helper tests run, because VB's
                    ' Or does not short-circuit.
                    If IsFirstAlertSmokeCO(zd) Or IsFirstAlertSmoke(zd) Then

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 1.255
                        p.Status = "Alarm Smoke"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 1.0
                        p.Status = "Alarm Smoke Silenced"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        ' Only the smoke/CO model gets the CO entries (type 2) and the CO
                        ' end-of-life entries (type 14). A smoke-only model goes straight to the
                        ' malfunction entries.
                        If IsFirstAlertSmokeCO(zd) Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2.255
                            p.Status = "Alarm CO"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2.0
                            p.Status = "Alarm CO Silenced"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 14.255
                            p.Status = "Alarm CO Sensor End of Life"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 14.0
                            p.Status = "Alarm CO Sensor End of Life Silenced"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                        End If

                        ' Malfunction (9) and test (12) follow the same .255 active and .0
                        ' silenced pattern as smoke.
                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 9.255
                        p.Status = "Alarm Malfunction"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 9.0
                        p.Status = "Alarm Malfunction Silenced"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 12.255
                        p.Status = "Alarm Test"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 12.0
                        p.Status = "Alarm Test Silenced"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        ' 13.255 Heartbeat has no 13.0 partner, unlike every other type in this
                        ' table.
                        p.Value = 13.255
                        p.Status = "Alarm Heartbeat"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                    ElseIf IsEverSpringST812(zd) Then
                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.Range
                        ' Starting at 0.000001 rather than 0 leaves value 0 to the No Notification
                        ' pair added above.
                        p.RangeStart = 0.000001
                        p.RangeEnd = 1.254
                        p.RangeStatusPrefix = "Notification Type.Level="
                        p.RangeStatusSuffix = ""
                        p.IncludeValues = True
                        p.ValueOffset = 0
                        p.RangeStatusDecimals = 3
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.Range
                        ' 1.256 starts just past 1.255, the Low Battery value, and this range ends
                        ' at 2.
                        p.RangeStart = 1.256
                        p.RangeEnd = 2
                        p.RangeStatusPrefix = "Notification Type.Level="
                        p.RangeStatusSuffix = ""
                        p.IncludeValues = True
                        p.ValueOffset = 0
                        p.RangeStatusDecimals = 3
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.Range
                        ' 2.002 starts just past 2.001, the Power Applied value, and runs to
                        ' 255.999.
                        p.RangeStart = 2.002
                        p.RangeEnd = 255.999
                        p.RangeStatusPrefix = "Notification Type.Level="
                        p.RangeStatusSuffix = ""
                        p.IncludeValues = True
                        p.ValueOffset = 0
                        p.RangeStatusDecimals = 3
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 1.255
                        p.Status = "Low Battery"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                        p.Value = 2.001
                        p.Status = "Power Applied"
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                    Else
                        ' Other version 1 devices: one range over 0.000001..255.999, so every
                        ' nonzero type.level value shows in raw form, e.g. 7.008 reads
                        ' "Notification Type.Level=7.008". 0 stays No Notification.
                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                        p.PairType = VSVGPairs.VSVGPairType.Range
                        p.RangeStart = 0.000001
                        p.RangeEnd = 255.999
                        p.RangeStatusPrefix = "Notification Type.Level="
                        p.RangeStatusSuffix = ""
                        p.IncludeValues = True
                        p.ValueOffset = 0
                        p.RangeStatusDecimals = 3
                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                    End If
                    ' Every version 1 device ends here, whichever of the three tables ran.
                    Exit Sub
                End If

            End If

        End If

        ' Shared block for version 2 fallbacks and all versions above 2. These three calls change
        ' flag bits on zd itself rather than adding pairs. SHOW_VALUES is set, and STATUS_ONLY and
        ' CONTROL_POPUP are cleared.
        zd.MISC_Set(HomeSeerAPI.Enums.dvMISC.SHOW_VALUES)
        zd.MISC_Clear(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
        zd.MISC_Clear(Enums.dvMISC.CONTROL_POPUP)

        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' 0 OK and 254 Unknown Event are added for every device that reaches here, before any
        ' type-specific entry. Several fixed tables below also use 0 (the 543/3/131 and 12/513/9
        ' motion sensors, HSM200, the pest trap and HSFS100), so the helper gets a second pair for
        ' 0 on those devices.
        p.Value = 0
        p.Status = "OK"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.Value = 254
        p.Status = "Unknown Event"
        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        ' s carries the current event's text from the Notification_Event lookup to the pair that
        ' uses it, and is cleared before each lookup.
        Dim s As String = ""

        ' Per-type entries are built only when the device has a positive notification type and a
        ' non-empty event list; otherwise the Else at the end adds a catch-all range. AndAlso
        ' short-circuits, so Count is never read on a Nothing list.
        If zd.ZWData.ccs_Type > 0 AndAlso zd.ZWData.Notification_Event_Types IsNot Nothing AndAlso _
            zd.ZWData.Notification_Event_Types.Count > 0 Then

            Dim nt As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE
            Try
                ' Enum.Parse takes the type number as text and returns it as the enum even when no
                ' member carries that number. An unrecognised type therefore does not throw; it
                ' just matches no case below, leaving only the OK and Unknown Event entries. Only
                ' input that cannot be parsed at all reaches the Catch.
                nt = [Enum].Parse(GetType(ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE), zd.ZWData.ccs_Type)
            Catch ex As Exception
                ' A failed parse falls back to Reserved rather than leaving nt unset.
                nt = ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Reserved
            End Try


            ' A type equal to 0 skips every per-type table and keeps only the shared entries.
            If nt <> 0 Then

                ' e receives the member values of whichever event enum the chosen case needs.
                ' Enum.GetValues returns them in ascending numeric order, so loop entries are
                ' added lowest event first.
                Dim e As Byte() = Nothing

                ' Each case follows one of two patterns: a fixed table for one manufacturer,
                ' product type and product ID triple (or helper test), or a loop over the type's
                ' event enum. In the loops the pair value is the event's own number, so a report
                ' of event n shows the text Notification_Event returns for n.
                Select Case nt
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Access_Control

                        ' Manufacturer 600, type 3, product 130: only Opened at 22 and Closed at
                        ' 23, each with a zone image. The event list is not consulted.
                        If zd.ZWRoot.Manufacturer_ID = 600 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 130 Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 22
                            p.Status = "Opened"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 23
                            p.Status = "Closed"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            ' Images use the same values as the texts: 22 gets the opened zone
                            ' image and 23 the restored one.
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 22
                            g.Graphic = "/images/HomeSeer/status/zoneopened.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 23
                            g.Graphic = "/images/HomeSeer/status/zonerestored.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        Else

                            ' Access Control is one of two loops that filter events. No_Event is
                            ' always added; any other event only if it appears in
                            ' zd.ZWData.Notification_Event_Types. Both sides of the Or are
                            ' evaluated, so Contains also runs for No_Event.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL In e
                                If ev = ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.No_Event Or zd.ZWData.Notification_Event_Types.Contains(ev) Then
                                    s = ""
                                    s = zd.ZWData.Notification_Event(ev)

                                    ' Notification_Event_More_Data chooses the entry's shape. True
                                    ' gets text that can carry extra data; False gets plain text
                                    ' plus, for No_Event, Open and Closed, an image.
                                    Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                    If d = True Then
                                        Select Case ev
                                            ' The two user-code entry events get two pairs. The
                                            ' first is a plain single value at the event number.
                                            ' The second is a range from event×1000 to
                                            ' event×1000+40 with event×1000 as offset, so
                                            ' RangeStart minus ValueOffset is 0 and RangeEnd minus
                                            ' ValueOffset is 40.
                                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Enter_New_User_Code__while_programming_a_user_code_, ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.New_User_Code_Enter_Key_Pressed
                                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                                p.HasAdditionalData = False
                                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                                p.Value = ev
                                                p.Status = s
                                                p.IncludeValues = False
                                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                                p.HasAdditionalData = True
                                                p.PairType = VSVGPairs.VSVGPairType.Range
                                                ' For event number n, st is n×1000, so the range
                                                ' covers n×1000..n×1000+40 and lies far above the
                                                ' single value n.
                                                Dim st As Integer = Convert.ToInt32(ev) * 1000
                                                p.RangeStart = st
                                                p.RangeEnd = st + 40
                                                ' The prefix begins with a space and the suffix is a
                                                ' space plus the event text, so the status reads "
                                                ' User Code ", the value, then the event text.
                                                p.RangeStatusPrefix = " User Code "
                                                p.RangeStatusSuffix = " " & s
                                                p.ValueOffset = st
                                                p.IncludeValues = True
                                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                            Case Else
                                                ' Other access events with extra data set
                                                ' HasAdditionalData True. The text is the event
                                                ' text, a space, then AddDataReplace(0), the
                                                ' placeholder for the device's additional-data item
                                                ' 0. The first Status assignment is replaced by the
                                                ' second, which uses s, already holding the same
                                                ' Notification_Event result.
                                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                                p.HasAdditionalData = True
                                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                                p.Value = ev
                                                p.IncludeValues = False
                                                'get status from data
                                                p.Status = zd.ZWData.Notification_Event(ev)
                                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                        End Select
                                    Else


                                        ' Events without extra data: a single value at the event
                                        ' number with the plain event text.
                                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                        p.HasAdditionalData = False
                                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                        p.Value = ev
                                        p.Status = s
                                        p.IncludeValues = False

                                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                        ' Only No_Event, Open and Closed get images; every other
                                        ' access event shows text alone.
                                        Select Case ev
                                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.No_Event
                                                g = New VSVGPairs.VGPair
                                                g.PairType = VSVGPairs.VSVGPairType.SingleValue
                                                g.Set_Value = ev
                                                g.Graphic = "/images/HomeSeer/status/noevent.png"
                                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Open
                                                g = New VSVGPairs.VGPair
                                                g.PairType = VSVGPairs.VSVGPairType.SingleValue
                                                g.Set_Value = ev
                                                g.Graphic = "/images/HomeSeer/status/open.png"
                                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                                            Case ZW_ConstantsEnums.NOTIFICATION_EVENT_ACCESS_CONTROL.Closed
                                                g = New VSVGPairs.VGPair
                                                g.PairType = VSVGPairs.VSVGPairType.SingleValue
                                                g.Set_Value = ev
                                                g.Graphic = "/images/HomeSeer/status/closed.png"
                                                Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                                        End Select


                                    End If

                                End If
                            Next
                        End If

                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Appliance

                        ' Appliance and the Clock, CO, CO2, Emergency, Home Health, Power
                        ' Management, Smoke, Siren, Water Valve, Weather, Irrigation and Gas cases
                        ' add a pair for every member of their event enum. None are filtered by
                        ' Notification_Event_Types, so a device gets entries even for events
                        ' absent from its event list.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_APPLIANCE In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            ' Same two shapes as Access Control: extra-data events get the event
                            ' text, a space and the additional-data placeholder; others get the
                            ' plain text. No images are added in these loops.
                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If

                        Next


                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Clock
                        ' Clock: same unfiltered loop and entry shapes as Appliance.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_CLOCK In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If

                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO
                        ' CO: unfiltered loop over the CO alarm events, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If

                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.CO2
                        ' CO2: unfiltered loop over the CO2 alarm events, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_CO2_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If

                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Emergency
                        ' Emergency: unfiltered loop over the emergency alarm events, same entry
                        ' shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_EMERGENCY_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If

                        Next

                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Heat
                        ' Manufacturer 12, type 513, product 10 gets two fixed heat entries, 6 low
                        ' and 4 high, each with an image. The same triple has its own tables in
                        ' the Home Security and Water cases, so which applies depends on
                        ' zd.ZWData.ccs_Type.
                        If zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 513 And zd.ZWRoot.Manufacturer_Prod_ID = 10 Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 6
                            p.Status = "Low Temperature Warning"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 6
                            g.Graphic = "/images/HomeSeer/status/Cool.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 4
                            p.Status = "High Temperature Warning"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 4
                            g.Graphic = "/images/HomeSeer/status/Heat.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        Else
                            ' Other heat devices: unfiltered loop over the heat alarm events.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_HEAT_ALARM In e
                                s = ""
                                s = zd.ZWData.Notification_Event(ev)
                                Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                If d = True Then
                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = True
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.IncludeValues = False
                                    'get status from data
                                    p.Status = zd.ZWData.Notification_Event(ev)
                                    p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                                Else

                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = False
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.Status = s
                                    p.IncludeValues = False

                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                End If

                            Next
                        End If
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Health
                        ' Home Health: unfiltered loop, same entry shapes as Appliance.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_HEALTH In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If


                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Home_Security

                        ' Home Security has four fixed tables keyed by manufacturer triple, one
                        ' for IsHSM200, and a filtered loop for the rest. 543/3/131 gets 8 Motion
                        ' Detected and 0 No Motion, each with a motion image.
                        If zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 131 Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 8
                            p.Status = "Motion Detected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 0
                            p.Status = "No Motion"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 8
                            g.Graphic = "/images/HomeSeer/status/motion.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 0
                            g.Graphic = "/images/HomeSeer/status/nomotion.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)


                        ElseIf zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 513 And zd.ZWRoot.Manufacturer_Prod_ID = 10 Then
                            ' 12/513/10 gets only a Tampered entry at 9, with the malfunction
                            ' image; no motion text is defined for it here.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 9
                            p.Status = "Tampered"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 9
                            g.Graphic = "/images/HomeSeer/status/alarmmalfunction.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        ElseIf zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 513 And zd.ZWRoot.Manufacturer_Prod_ID = 8 Then   '  HomeSeer  HSM100  v3.1 or eariler
                            ' 12/513/8 puts Tampered at 3, not 9 as on product 10, and uses the
                            ' cover-removed image.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 3
                            p.Status = "Tampered"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 3
                            g.Graphic = "/images/HomeSeer/status/tamperingcoverremoved.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        ElseIf zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 513 And zd.ZWRoot.Manufacturer_Prod_ID = 9 Then  '  HomeSeer  HSM100  v3.2 or newer

                            ' 12/513/9 gets 0 No Motion, 8 Motion and 9 Moved, each with its own
                            ' image. 9 means moved here but tampered on product 10.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 0
                            p.Status = "No Motion"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 0
                            g.Graphic = "/images/HomeSeer/status/nomotion.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 8
                            p.Status = "Motion"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 8
                            g.Graphic = "/images/HomeSeer/status/motion.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 9
                            p.Status = "Moved"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 9
                            g.Graphic = "/images/HomeSeer/status/alarm.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                        ElseIf IsHSM200(zd) Then  '  HomeSeer HSM200

                            ' HSM200 uses 7 for motion, not 8 as in the tables above, with 0 for
                            ' no motion.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 0
                            p.Status = "No Motion"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 0
                            g.Graphic = "/images/HomeSeer/status/nomotion.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 7
                            p.Status = "Motion"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New HomeSeerAPI.VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 7
                            g.Graphic = "/images/HomeSeer/status/motion.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        Else

                            ' Other security devices: filtered like Access Control, with No_Event
                            ' always added and other events only if they appear in the event list.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY In e
                                If ev = ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.No_Event Or zd.ZWData.Notification_Event_Types.Contains(ev) Then


                                    s = ""
                                    s = zd.ZWData.Notification_Event(ev)
                                    Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                    If d = True Then

                                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                        p.HasAdditionalData = True
                                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                        p.Value = ev
                                        p.IncludeValues = False
                                        'get status from data
                                        p.Status = zd.ZWData.Notification_Event(ev)
                                        p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                    Else

                                        p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                        p.HasAdditionalData = False
                                        p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                        p.Value = ev
                                        p.Status = s
                                        p.IncludeValues = False

                                        Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                    End If

                                    ' The motion image is tied to the literal value 8 rather than
                                    ' to ev, so it shows at 8 whatever number Motion_Detected has
                                    ' in the enum.
                                    If ev = ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.Motion_Detected Then
                                        g = New VSVGPairs.VGPair
                                        g.PairType = VSVGPairs.VSVGPairType.SingleValue
                                        g.Set_Value = 8
                                        g.Graphic = "/images/HomeSeer/status/motion.gif"
                                        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                                    End If

                                    ' No_Event gets the no-event image at its own value.
                                    If ev = ZW_ConstantsEnums.NOTIFICATION_EVENT_HOME_SECURITY.No_Event Then
                                        g = New VSVGPairs.VGPair
                                        g.PairType = VSVGPairs.VSVGPairType.SingleValue
                                        g.Set_Value = ev
                                        g.Graphic = "/images/HomeSeer/status/noevent.png"
                                        Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                                    End If

                                End If
                            Next
                        End If


                        Exit Select

                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Power_Management
                        ' Power Management: unfiltered loop, same entry shapes as Appliance.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_POWER_MANAGEMENT In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select

                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Smoke
                        ' Smoke: unfiltered loop over the smoke alarm events, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_SMOKE_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select

                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.System
                        ' e is filled before the valve test, but only the non-valve path below
                        ' iterates it.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM))
                        If IsHomeSeerWaterValve(zd) Then
                            ' HomeSeer water valve: a single entry at 3 with the malfunction image
                            ' and no event loop. HasAdditionalData is True, but the text holds no
                            ' AddDataReplace placeholder.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.HasAdditionalData = True
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 3
                            p.IncludeValues = False
                            p.Status = "Valve Cable Disconnected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 3
                            g.Graphic = "/images/HomeSeer/status/alarmmalfunction.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                        Else
                            ' Other System devices: unfiltered loop over the system events.
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_SYSTEM In e
                                s = ""
                                s = zd.ZWData.Notification_Event(ev)
                                Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                If d = True Then
                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = True
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.IncludeValues = False
                                    'get status from data
                                    p.Status = zd.ZWData.Notification_Event(ev)
                                    p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                                Else

                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = False
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.Status = s
                                    p.IncludeValues = False

                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                End If
                            Next
                        End If
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water
                        ' 12/513/10 and 12/514/1 share the same Water Detected entry at 2 with the
                        ' water image. 543/3/133 gets Leak Detected at 2 with no image, and all
                        ' other devices get the unfiltered water loop.
                        If zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 513 And zd.ZWRoot.Manufacturer_Prod_ID = 10 Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2
                            p.Status = "Water Detected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 2
                            g.Graphic = "/images/HomeSeer/status/water.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                        ElseIf zd.ZWRoot.Manufacturer_ID = 12 And zd.ZWRoot.Manufacturer_Prod_Type = 514 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2
                            p.Status = "Water Detected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 2
                            g.Graphic = "/images/HomeSeer/status/water.gif"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                        ElseIf zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 133 Then
                            ' This product's entry at 2 has no VGPair, unlike the two HomeSeer
                            ' triples above.
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2
                            p.Status = "Leak Detected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                        Else

                            ' Other water devices: unfiltered loop over the water alarm events.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_ALARM In e
                                s = ""
                                s = zd.ZWData.Notification_Event(ev)
                                Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                If d = True Then
                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = True
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.IncludeValues = False
                                    'get status from data
                                    p.Status = zd.ZWData.Notification_Event(ev)
                                    p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                                Else

                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = False
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.Status = s
                                    p.IncludeValues = False

                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                End If
                            Next
                        End If
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Siren

                        ' Siren: unfiltered loop, same entry shapes as Appliance.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_SIREN In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Water_Valve
                        ' Water Valve: unfiltered loop over the water valve events. It is separate
                        ' from the System case, which treats the HomeSeer valve specially.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_WATER_VALVE In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Weather_Alarm
                        ' Weather: unfiltered loop, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_WEATHER_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Irrigation
                        ' Irrigation: unfiltered loop, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_IRRIGATION In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Gas_Alarm
                        ' Gas: unfiltered loop, same entry shapes.
                        e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM))
                        For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_GAS_ALARM In e
                            s = ""
                            s = zd.ZWData.Notification_Event(ev)
                            Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                            If d = True Then
                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = True
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.IncludeValues = False
                                'get status from data
                                p.Status = zd.ZWData.Notification_Event(ev)
                                p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                            Else

                                p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                p.HasAdditionalData = False
                                p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                p.Value = ev
                                p.Status = s
                                p.IncludeValues = False

                                Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            End If
                        Next
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Pest_Control
                        ' 543/3/260 trap: four fixed states 8, 0, 2 and 4. 0 Pest Removed reuses
                        ' value 0, which already received the shared OK entry, so the status
                        ' helper gets both for 0.
                        If zd.ZWRoot.Manufacturer_ID = 543 And zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 260 Then

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 8
                            p.Status = "Pest Exterminated"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 0
                            p.Status = "Pest Removed"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2
                            p.Status = "Trap Armed"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 4
                            p.Status = "Trap UnArmed"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            ' Images: 8 gets the tripped trap, 2 the alarm-test icon, and 0 and 4
                            ' both use alarm.png.
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 8
                            g.Graphic = "/images/HomeSeer/status/mousetrap-tripped.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 0
                            g.Graphic = "/images/HomeSeer/status/alarm.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 2
                            g.Graphic = "/images/HomeSeer/status/alarmtest.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 4
                            g.Graphic = "/images/HomeSeer/status/alarm.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)
                        Else

                            ' Other pest devices: unfiltered loop over the pest control events.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_PEST_CONTROL In e
                                s = ""
                                s = zd.ZWData.Notification_Event(ev)
                                Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                If d = True Then
                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = True
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.IncludeValues = False
                                    'get status from data
                                    p.Status = zd.ZWData.Notification_Event(ev)
                                    p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                                Else

                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = False
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.Status = s
                                    p.IncludeValues = False

                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                End If
                            Next
                        End If
                        Exit Select
                    Case ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE.Light_Detected

                        ' HSFS100: 0 No Light, 1 Light Detected and 2 Color Change. 1 and 2 are
                        ' flagged HasAdditionalData, but their text holds no placeholder.
                        If IsHSFS100(zd) Then
                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 0
                            p.Status = "No Light"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.HasAdditionalData = True
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 1
                            p.IncludeValues = False
                            p.Status = "Light Detected"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                            p.HasAdditionalData = True
                            p.PairType = VSVGPairs.VSVGPairType.SingleValue
                            p.Value = 2
                            p.IncludeValues = False
                            p.Status = "Color Change"
                            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                            ' Images follow brightness: 0 shows the 0% icon, 1 the 100% icon and 2
                            ' the 50% icon.
                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 0
                            g.Graphic = "/images/HomeSeer/status/luminance-00.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 1
                            g.Graphic = "/images/HomeSeer/status/luminance-100.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                            g = New VSVGPairs.VGPair
                            g.PairType = VSVGPairs.VSVGPairType.SingleValue
                            g.Set_Value = 2
                            g.Graphic = "/images/HomeSeer/status/luminance-50.png"
                            Default_VG_Pairs_AddUpdateUtil(zd.dvRef, g)

                        Else

                            ' Other light sensors: unfiltered loop over the light-detected events.
                            e = System.Enum.GetValues(GetType(ZW_ConstantsEnums.NOTIFICATION_EVENT_LIGHT_DETECTED))
                            For Each ev As ZW_ConstantsEnums.NOTIFICATION_EVENT_LIGHT_DETECTED In e
                                s = ""
                                s = zd.ZWData.Notification_Event(ev)
                                Dim d As Boolean = zd.ZWData.Notification_Event_More_Data(ev)

                                If d = True Then
                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = True
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.IncludeValues = False
                                    'get status from data
                                    p.Status = zd.ZWData.Notification_Event(ev)
                                    p.Status = s & " " & VSVGPairs.VSPair.AddDataReplace(0)
                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)
                                Else

                                    p = New VSVGPairs.VSPair(ePairStatusControl.Status)
                                    p.HasAdditionalData = False
                                    p.PairType = VSVGPairs.VSVGPairType.SingleValue
                                    p.Value = ev
                                    p.Status = s
                                    p.IncludeValues = False

                                    Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

                                End If
                            Next
                        End If ' IsDevice FS100

                        Exit Select

                End Select

            End If

        Else  ' display this to user if Notification Data not found

            ' Reached when the type is 0 or below, or the event list is Nothing or empty. A range
            ' 1..254 shows the value inside an error text, e.g. 7 reads "Notification Type 7
            ' Received, but no alarm types have been defined for this device. (ERROR)". Its upper
            ' end, 254, is also the Unknown Event single value added above.
            p = New VSVGPairs.VSPair(ePairStatusControl.Status)
            p.PairType = VSVGPairs.VSVGPairType.Range
            p.RangeStart = 1
            p.RangeEnd = 254
            p.RangeStatusPrefix = "Notification Type "
            p.RangeStatusSuffix = " Received, but no alarm types have been defined for this device. (ERROR)"
            p.IncludeValues = True
            p.ValueOffset = 0
            Default_VS_Pairs_AddUpdateUtil(zd.dvRef, p)

        End If

    End Sub

End Class
End Namespace
