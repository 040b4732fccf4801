Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Builds the page and fills zwave_settings_all with one ZwaveSettingsDevice per supported
    ''' product. Each device is identified by manufacturer_id plus its product_id and product_type
    ''' lists. It holds ZwaveSettingItems, each with a label, a control type, a parameter number
    ''' and, as the trailing 1, 2 or 4, the value size in bytes. Every new page object rebuilds the
    ''' whole catalogue, since it lives in an instance field.
    ''' </summary>
    Public Sub New(pagename As String)
        ' MyBase.New must stay first. VB runs the field initializers right after it, so
        ' zwave_settings_all, ParmWritesAll and LockPinCodesAll already exist when the statements
        ' below run.
        MyBase.New(pagename)

        ' LoadParmWrites and LockLoadPinCodes run outside the Try. An exception from either leaves
        ' the constructor, and the device catalogue below is never built.
        LoadParmWrites()

        ' Called second, and only after LoadParmWrites has returned normally. Both loaders
        ' therefore finish before the Try starts adding catalogue entries.
        LockLoadPinCodes()

        ' The empty Catch swallows any exception while building the catalogue. Devices already
        ' added stay. The device being built is dropped, because its Add comes last, and every
        ' later device is missing. Nothing is logged.
        Try
            ' These two variables are reused for every device and item. Rebinding them with New
            ' leaves what was already added untouched. Each item must be added to its device, and
            ' each device to zwave_settings_all, before the next New; a forgotten Add silently
            ' drops that entry.
            Dim new_zwave_settings_device As ZwaveSettingsDevice
            ' Declared without a value, so it is Nothing until the first New below. Each item is
            ' created, configured and added to its device before the variable is pointed at the
            ' next item.
            Dim new_zwave_settings_item As ZwaveSettingItem

            ' Each device block here runs in the same order: create the device, set Title and
            ' manufacturer_id, add at least one product_id and one product_type, set the UI name,
            ' add any items, then add the device to zwave_settings_all.
            new_zwave_settings_device = New ZwaveSettingsDevice
            ' Title and default_device_name_for_ui hold the same text for this entry. Some later
            ' entries give a shorter UI name, such as "HSM200" or "Blinds".
            new_zwave_settings_device.Title = "ZOOZ ZEN20 Powerstrip"
            ' Manufacturer 634 appears again further down with product_id 13 and product_type 257.
            ' Those values, against 40964 and 40960 here, tell the two entries apart in this
            ' table.
            new_zwave_settings_device.manufacturer_id = 634
            ' product_id and product_type are lists filled through Add, so one entry can stand for
            ' several ids or types. This entry adds one of each.
            new_zwave_settings_device.product_id.Add(40964)
            new_zwave_settings_device.product_type.Add(40960)
            new_zwave_settings_device.default_device_name_for_ui = "ZOOZ ZEN20 Powerstrip"
            ' Droplist items set droplist_range_type. The value options means the choices are the
            ' key/value pairs added below, where the key is the number for the parameter and the
            ' string is only the label.
            new_zwave_settings_item = New ZwaveSettingItem("Power ON Mode", control_type_value.droplist, "Value", 1, 1)
            ' Most droplist items in this table set droplist_range_type right after construction.
            ' Items of the range kind also set range_start and range_end instead of adding
            ' options.
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' The keys run 0, 1, 2 with no gaps, so the chosen label maps straight to a
            ' single-byte value from 0 to 2.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Restore Last State"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Each Outlet is ON"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Each Outlet is OFF"))
            ' Items are appended, so the device lists them in the order this code adds them.
            ' Parameter 1 comes first for this entry.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' These intervals use size 4, so they are not capped at 65535 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("Wattage Report Threshold (seconds)", control_type_value.textbox, "Value", 2, 4)
            ' Textbox items here carry no option list and set no droplist_range_type. The number
            ' is typed in as it stands. This is parameter 2, with 4 bytes.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 3 follows the same 4-byte textbox pattern as parameter 2 above.
            new_zwave_settings_item = New ZwaveSettingItem("Wattage Report Interval (seconds)", control_type_value.textbox, "Value", 3, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4 is the last of the three 4-byte intervals. Example: 3600 asks for a kWh
            ' report every hour.
            new_zwave_settings_item = New ZwaveSettingItem("KWH Report Interval (seconds)", control_type_value.textbox, "Value", 4, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This Add is what puts the device into the catalogue. Entries are appended, so the
            ' catalogue keeps the order of this code, with this manufacturer 634 entry first.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Second entry. Manufacturer 12 recurs on many of the entries below, so only the
            ' product_id and product_type values tell those entries apart.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-WX300 Dimmer/Switch"
            new_zwave_settings_device.manufacturer_id = 12
            ' Two product_id values, 16438 and 16439, share this one entry and its single
            ' product_type.
            new_zwave_settings_device.product_id.Add(16438)
            new_zwave_settings_device.product_id.Add(16439)
            ' product_type 17479 is also used by the product_id 12340, 12342 and 12341 entries
            ' under manufacturer 12, and by the manufacturer 789 entry.
            new_zwave_settings_device.product_type.Add(17479)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-WX300 Dimmer/Switch"
            ' Option keys and labels for parameter 3 differ between HomeSeer models (compare the
            ' HS-FC200+ and HS-WD200+ entries), so tables must not be copied from one device to
            ' another.
            new_zwave_settings_item = New ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1)
            ' Two options only, keys 0 and 1, stored in one byte.
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off if Load is Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "On if Load is Off"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4. The product_id 1/type 515, 12342 and 12341 entries under manufacturer
            ' 12 use the same 0 Normal / 1 Reverse table for it.
            new_zwave_settings_item = New ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reverse"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Each label gives two thresholds, the 3-wire figure then the 2-wire one. Which one
            ' applies follows Wire Mode, parameter 32, at the end of this device. Keys start at 1,
            ' and there is no 0 option.
            new_zwave_settings_item = New ZwaveSettingItem("Low Dimming Threshold (Dimmer Mode Only) 3Wire/2Wire", control_type_value.droplist, "Value", 5, 1)
            ' Fourteen options follow, keys 1 to 14 in ascending order, all within one byte.
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "16%/25%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "16.8%/25.4%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "17.5%/25.8%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "18.2%/26.2%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "19%/26.6%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "19.6%/27%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "20.2%/27.3%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "21%/27.6%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "21.8%/27.9%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "22.4%/28.2%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "23.2%/28.5%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "23.9%/28.8%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "24.5%/29%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "25%/30%"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 6, a single-byte on/off choice.
            new_zwave_settings_item = New ZwaveSettingItem("Faster Response/Disable Multitap", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' Key 1 is listed before key 0. The value comes from the key, not from the position in
            ' the list.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Remote ramp is parameter 11 and local ramp is 12. The HS-WD200+ entries list them in
            ' the other order; only the parameter number ties a label to the setting. Example: 5
            ' means a 5 second ramp.
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Remote Control (Dimmer Mode Only) (0-90) (1=1 second)", control_type_value.textbox, "Value", 11, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The local ramp takes the same 0-90 second range and 1-byte size as the remote ramp
            ' above. Example: 0 is the bottom of the range, and 90 means a 90 second ramp.
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Local Control (Dimmer Mode Only) (0-90) (1=1 second)", control_type_value.textbox, "Value", 12, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13 switches status mode off (0) or on (1). The labels of the LED color
            ' items for parameters 21 to 27 below refer to this mode.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Default LED Color uses 0 for White and has no Off. The per-LED status colors below
            ' use 0 for Off and 7 for White, so the two tables are not interchangeable.
            new_zwave_settings_item = New ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1)
            ' Seven colors, keys 0 to 6, one byte.
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "White"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameters 21 to 27 are one per LED, from LED 1 at the bottom to LED 7 at the top.
            ' The parameter number is 20 plus the LED number, so LED 5 is parameter 25. All seven
            ' use the same eight-entry table, keys 0 to 7.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 1 (Bottom) in status mode", control_type_value.droplist, "Value", 21, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 2 is parameter 22 and uses the same 0-7 color table as LED 1.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 2 in status mode", control_type_value.droplist, "Value", 22, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 3 is parameter 23, with the same table.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 3 in status mode", control_type_value.droplist, "Value", 23, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 4 is parameter 24, with the same table.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 4 in status mode", control_type_value.droplist, "Value", 24, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 5 is parameter 25, with the same table.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 5 in status mode", control_type_value.droplist, "Value", 25, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 6 is parameter 26, with the same table.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 6 in status mode", control_type_value.droplist, "Value", 26, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' LED 7, the top one, is parameter 27. It is the last of the seven per-LED color
            ' items.
            new_zwave_settings_item = New ZwaveSettingItem("Color for LED 7 (Top) in status mode", control_type_value.droplist, "Value", 27, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "White"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' One step is 100 ms, so 10 is 1 second and 255 is 25.5 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Listed last even though the threshold table for parameter 5 depends on it. Item
            ' order in these lists does not follow dependencies between parameters.
            new_zwave_settings_item = New ZwaveSettingItem("Wire Mode", control_type_value.droplist, "Value", 32, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "3 wire with neutral"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "2 wire no neutral"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with 17 items: parameters 3, 4, 5, 6, 11, 12, 13, 14, 21 to 27, 30
            ' and 32.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Third entry, manufacturer 12 again.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HSM200 Multi-sensor"
            new_zwave_settings_device.manufacturer_id = 12
            ' product_id 1 also appears under manufacturer 12 with product_type 515 and
            ' product_type 514. Here product_type 4 sets this entry apart.
            new_zwave_settings_device.product_id.Add(1)
            new_zwave_settings_device.product_type.Add(4)
            ' The UI name is shorter than Title for this entry.
            new_zwave_settings_device.default_device_name_for_ui = "HSM200"
            ' The 0-127 limits in these labels match the largest value a signed single byte holds,
            ' which is the size given here.
            new_zwave_settings_item = New ZwaveSettingItem("Motion OFF delay (0-127 minutes 0=no timeout, always send motion)", control_type_value.textbox, "Value", 1, 1)
            ' Parameter 1: 0 removes the timeout, and example 5 means motion clears after 5
            ' minutes.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 15 means a light report every 15 minutes, and 0 stops the reports.
            new_zwave_settings_item = New ZwaveSettingItem("Light report interval (0-127 minutes 0=no report)", control_type_value.textbox, "Value", 3, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 0-127 minute range and 1-byte size as the light interval above.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature report interval (0-127 minutes 0=no report)", control_type_value.textbox, "Value", 4, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 2 is added after 3 and 4. The parameter number, not the position,
            ' identifies the setting.
            new_zwave_settings_item = New ZwaveSettingItem("Associated device ON level (0-99% 0=Send Off)", control_type_value.textbox, "Value", 2, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry holds four single-byte textbox items, for parameters 1 to 4.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Fourth entry, manufacturer 647.
            new_zwave_settings_device = New ZwaveSettingsDevice
            ' This entry has no items and exists only for its default names. default_child_names
            ' pairs a COMMANDCLASS value with a name, here SWITCH_MULTILEVEL with "Position".
            new_zwave_settings_device.Title = "IBlinds Blinds Controller"
            ' Manufacturer 647 appears only on this entry in the table.
            new_zwave_settings_device.manufacturer_id = 647
            new_zwave_settings_device.product_id.Add(113)
            ' product_type 4 matches the previous entry, but the manufacturer differs, 647 here
            ' against 12 there.
            new_zwave_settings_device.product_type.Add(4)
            ' The UI name is much shorter than Title here.
            new_zwave_settings_device.default_device_name_for_ui = "Blinds"
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SWITCH_MULTILEVEL, "Position"))
            ' Added with an empty ZwaveSettingItems list and a single child name.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Fifth entry, manufacturer 96, with two 2-byte items.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Everspring Voice Siren"
            ' Manufacturer 96 appears only on this entry.
            new_zwave_settings_device.manufacturer_id = 96
            new_zwave_settings_device.product_id.Add(3)
            new_zwave_settings_device.product_type.Add(12)
            new_zwave_settings_device.default_device_name_for_ui = "Voice Siren"
            ' Size 2 is needed because 600 seconds and 1440 minutes both exceed the 255 that one
            ' byte holds.
            new_zwave_settings_item = New ZwaveSettingItem("Siren Alarm Period (10-600 seconds)", control_type_value.textbox, "Value", 1, 2)
            ' Parameter 1. Example: 120 gives a two-minute alarm, within the label's 10-600 range.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 1440 minutes is 24 hours, and 60 reports once an hour.
            new_zwave_settings_item = New ZwaveSettingItem("Temp/Humidity Report Interval (1-1440 minutes)", control_type_value.textbox, "Value", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 96 entry is complete with its two items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Sixth entry, manufacturer 881.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Aeon Trisensor"
            new_zwave_settings_device.manufacturer_id = 881
            new_zwave_settings_device.product_id.Add(5)
            ' product_type 258 recurs under manufacturers 134 and 271. The manufacturer and
            ' product_id keep those entries distinct.
            new_zwave_settings_device.product_type.Add(258)
            new_zwave_settings_device.default_device_name_for_ui = "Aeon Trisensor"
            ' Retrigger and clear times are both 2-byte second counts, parameters 1 and 2.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Retrigger Time (seconds)", control_type_value.textbox, "Value", 1, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 30 clears motion 30 seconds after the last detection.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Clear Time (seconds)", control_type_value.textbox, "Value", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A single byte is enough, since 0 disables the sensor and 11 is the most sensitive
            ' setting.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Sensitivity (0-11 0=sensor disabled, 11=most sensitive)", control_type_value.textbox, "Value", 3, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4 turns binary sensor reports off (0) or on (1).
            new_zwave_settings_item = New ZwaveSettingItem("Binary Sensor Report Enable", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 5. Key 0 here turns both groups off.
            new_zwave_settings_item = New ZwaveSettingItem("Disable BASIC_SET to Associated Nodes", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable All"))
            ' The keys act as two flags. 1 enables group 2, 2 enables group 3, 3 = 1 + 2 enables
            ' both, and 0 disables both.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled Group 2 Basic Set, Group 3 Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Enabled Group 3 Basic Set, Group 2 Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Enabled Group 2 and Group 3 Basic Set"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Six choices, keys 0 to 5. Keys 0 and 1 send on both motion and clear, in opposite
            ' senses. Keys 2 and 3 send only when motion is sensed, and 4 and 5 only when it
            ' clears.
            new_zwave_settings_item = New ZwaveSettingItem("Basic Set Value Settings for Group 2", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Send BASIC_SET 0xFF to devices in group 2 when motion sensed, 0x00 when cleared"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Send BASIC_SET 0x00 to devices in group 2 when motion sensed, 0xFF when cleared"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Send BASIC_SET 0xFF to devices in group 2 when motion sensed"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Send BASIC_SET 0x00 to devices in group 2 when motion sensed"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Send BASIC_SET 0x00 to devices in group 2 when motion is cleared"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Send BASIC_SET 0xFF to devices in group 2 when motion is cleared"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The value is in tenths of a degree: 250 means 25.0, -400 means -40.0 and 1185 means
            ' 118.5. Two bytes cover the whole range.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Alarm Value (-400-1185)(temp=value*.1)", control_type_value.textbox, "Value", 7, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 10 switches the LED blink on motion off (0) or on (1).
            new_zwave_settings_item = New ZwaveSettingItem("LED Indicate Disable", control_type_value.droplist, "Value", 10, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable LED Blink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Blink LED when motion sensed"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This color table differs from the HomeSeer one: 4 is Yellow, 5 is Pink and 7 is
            ' Purple. The same table repeats for parameters 11 to 15.
            new_zwave_settings_item = New ZwaveSettingItem("LED Color for Motion Event", control_type_value.droplist, "Value", 11, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Pink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Purple"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 12, same 0-7 color table as parameter 11.
            new_zwave_settings_item = New ZwaveSettingItem("LED Color for Temperature Sensor Report", control_type_value.droplist, "Value", 12, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Pink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Purple"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, same color table.
            new_zwave_settings_item = New ZwaveSettingItem("LED Color Light Sensor Report", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Pink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Purple"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 14, same color table.
            new_zwave_settings_item = New ZwaveSettingItem("LED Color for Battery Report", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Pink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Purple"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 15, the last of the five color items.
            new_zwave_settings_item = New ZwaveSettingItem("LED Color for Wake Up Notification Report", control_type_value.droplist, "Value", 15, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Pink"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Purple"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 20 picks the unit: 0 Celsius, 1 Fahrenheit.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Scale Setting", control_type_value.droplist, "Value", 20, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Celsius"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Fahrenheit"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The value is in tenths of a degree. 20 means a change of 2 degrees either way
            ' triggers a report, and 250 is 25 degrees.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Threshold to Report (0-250)(20=-2 or +2 degree)", control_type_value.textbox, "Value", 21, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 100 sends a report after a 100 lux change. The label's top of 10000 is
            ' above 255, so 2 bytes are needed.
            new_zwave_settings_item = New ZwaveSettingItem("Light Threshold to Report (0-10000 lux)", control_type_value.textbox, "Value", 22, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 32767 is the largest signed two-byte value, so the 2-byte size covers the label's
            ' range. Example: 3600 reports once an hour.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Sensor Report Interval (1-32767 seconds)", control_type_value.textbox, "Value", 23, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 1-32767 second range and 2-byte size as the temperature interval above.
            new_zwave_settings_item = New ZwaveSettingItem("Light Sensor Report Interval (1-32767 seconds)", control_type_value.textbox, "Value", 24, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The value is in tenths of a degree, so -200 to +200 spans -20.0 to +20.0 degrees.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Offset Value (-200 to +200)(temp=value*.1)", control_type_value.textbox, "Value", 30, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The offset can be negative, -1000 to +1000, which fits a signed two-byte value.
            new_zwave_settings_item = New ZwaveSettingItem("Light Intensity Offset Value (-1000 to +1000 lux)", control_type_value.textbox, "Value", 31, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 881 entry ends here with 19 items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Seventh entry. Manufacturer 134 appears again later with product_id 130.
            new_zwave_settings_device = New ZwaveSettingsDevice
            ' One product_id is paired here with three product_type values.
            new_zwave_settings_device.Title = "Aeon Nano Switch ZW-116"
            new_zwave_settings_device.manufacturer_id = 134
            ' One product_id, 116, is paired with three product_type values: 259, 515 and 3.
            new_zwave_settings_device.product_id.Add(116)
            new_zwave_settings_device.product_type.Add(259)
            new_zwave_settings_device.product_type.Add(515)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Aeon Nano Switch ZW-116"
            ' The keys are sums of report flags read from the labels: KWH 1, Watts 2, Volts 4,
            ' Amps 8. Example: 6 = 4 + 2 is Volts and Watts, and 15 covers all four. The size is 4
            ' bytes although every key fits in one.
            new_zwave_settings_item = New ZwaveSettingItem("Reports sent to Report Group 1", control_type_value.droplist, "Value", 101, 4)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "KWH and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Volts Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "Amps"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "Amps and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "Amps and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "Amps Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "Amps and Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "Amps Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "Amps Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(15, "Amps Volts Watts and KWH"))
            ' Parameter 101 carries 15 options, keys 1 to 15 with no key 0.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameters 102 and 103 repeat the same 1-15 flag table as 101.
            new_zwave_settings_item = New ZwaveSettingItem("Reports sent to Report Group 2", control_type_value.droplist, "Value", 102, 4)
            ' The same 15 keys follow for parameter 102, from 1 for kWh only up to 15 for all four
            ' reports.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "KWH and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Volts Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "Amps"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "Amps and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "Amps and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "Amps Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "Amps and Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "Amps Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "Amps Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(15, "Amps Volts Watts and KWH"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 103, Report Group 3, repeats the 15-key table once more.
            new_zwave_settings_item = New ZwaveSettingItem("Reports sent to Report Group 3", control_type_value.droplist, "Value", 103, 4)
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "KWH and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Volts Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "Amps"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "Amps and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "Amps and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "Amps Watts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "Amps and Volts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "Amps Volts and KWH"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "Amps Volts and Watts"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(15, "Amps Volts Watts and KWH"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Size 4, so the interval is not capped at 65535 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("Report Interval to Group 1 (seconds)", control_type_value.textbox, "Value", 111, 4)
            ' Parameters 111 to 113 pair with report groups 1 to 3; each number is 110 plus the
            ' group number. Example: 600 sends group 1 reports every ten minutes.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Group 2 interval, parameter 112, 4 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Report Interval to Group 2 (seconds)", control_type_value.textbox, "Value", 112, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Group 3 interval, parameter 113, 4 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Report Interval to Group 3 (seconds)", control_type_value.textbox, "Value", 113, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 134, product_id 116 entry ends with six items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Eighth entry, manufacturer 12 with product_id 12340.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-WD100+ Dimmer"
            new_zwave_settings_device.manufacturer_id = 12
            ' The same product_id 12340 is also used under manufacturers 789 and 99, with
            ' product_type 17479 and 18765 respectively.
            new_zwave_settings_device.product_id.Add(12340)
            new_zwave_settings_device.product_type.Add(17479)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-WD100+ Dimmer"
            ' The HS-WD100+ items come in pairs, one with version_range "50.0-50.99" and one with
            ' "5.0-5.99", each a "low-high" string. Within a pair the sizes differ for parameters
            ' 4, 7 and 9 (2 bytes on 50.x, 1 byte on 5.x). The two ranges of a pair must not
            ' overlap, since both describe the same parameter.
            new_zwave_settings_item = New ZwaveSettingItem("Switch Orientation", control_type_value.droplist, "Value", 4, 2)
            ' This version range marks the item as one of the 50.x set.
            new_zwave_settings_item.version_range = "50.0-50.99"
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reversed"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same label, parameter and options as the item just above. Only the size and
            ' version_range differ.
            new_zwave_settings_item = New ZwaveSettingItem("Switch Orientation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.version_range = "5.0-5.99"
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reversed"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 7 in the 50.x set, 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 7, 2)
            ' Every item in the 50.x set carries this same range string.
            new_zwave_settings_item.version_range = "50.0-50.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The timer unit is 10 ms. 1 gives 10 ms per step and 255 gives 2.55 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 8, 2)
            new_zwave_settings_item.version_range = "50.0-50.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 9 in the 50.x set, 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 9, 2)
            new_zwave_settings_item.version_range = "50.0-50.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The local timer uses the same 10 ms unit as the remote timer, parameter 8. Example:
            ' 100 is one second per step.
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 10, 2)
            new_zwave_settings_item.version_range = "50.0-50.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The 5.x set uses size 1 for the step parameters 7 and 9 but keeps size 2 for the
            ' timers 8 and 10.
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 7, 1)
            new_zwave_settings_item.version_range = "5.0-5.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The remote timer keeps 2 bytes in the 5.x set as well.
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 8, 2)
            new_zwave_settings_item.version_range = "5.0-5.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The local step drops to 1 byte in the 5.x set, as the remote step does.
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 9, 1)
            new_zwave_settings_item.version_range = "5.0-5.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The local timer keeps 2 bytes in the 5.x set.
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 10, 2)
            new_zwave_settings_item.version_range = "5.0-5.99"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 5 is listed only for 50.4-50.99. No 5.x variant and no 50.0-50.3 variant
            ' exists.
            new_zwave_settings_item = New ZwaveSettingItem("Low Dimming Threshold", control_type_value.droplist, "Value", 5, 2)
            ' This range lies inside the 50.0-50.99 span used by the other 50.x items.
            new_zwave_settings_item.version_range = "50.4-50.99"
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' Key 1 is listed before key 0 for this threshold.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Lowest"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Standard"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The product_id 12340 entry ends with 11 items: two versions each of parameters 4, 7,
            ' 8, 9 and 10, plus one parameter 5.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' product_id 12340 and product_type 17479 are the same as the HS-WD100+ entry, so only
            ' manufacturer_id 789 tells the two apart. This entry sets no version_range, and its
            ' items use the 2-byte sizes of the 50.x set.
            new_zwave_settings_device = New ZwaveSettingsDevice
            ' Title and UI name are both the generic "Dimmer".
            new_zwave_settings_device.Title = "Dimmer"
            ' Manufacturer 789 appears only on this entry.
            new_zwave_settings_device.manufacturer_id = 789
            new_zwave_settings_device.product_id.Add(12340)
            new_zwave_settings_device.product_type.Add(17479)
            new_zwave_settings_device.default_device_name_for_ui = "Dimmer"
            ' Parameter 4 as a 2-byte droplist with the same two options as the 50.x item above.
            new_zwave_settings_item = New ZwaveSettingItem("Switch Orientation", control_type_value.droplist, "Value", 4, 2)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reversed"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The ramp items for parameters 7 to 10 follow in order, each 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 7, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Remote Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 8, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Step (1-99))", control_type_value.textbox, "Value", 9, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Local Ramp Rate Timer (1-255 1=10 milliseconds)", control_type_value.textbox, "Value", 10, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 5 is listed last, as in the manufacturer 12, product_id 12340 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Low Dimming Threshold", control_type_value.droplist, "Value", 5, 2)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Lowest"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Standard"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry holds six items, one per parameter 4, 5, 7, 8, 9 and 10.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Ninth entry, manufacturer 345, with a single item.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "QUBINO Flush Dimmer 0-10v"
            new_zwave_settings_device.manufacturer_id = 345
            ' product_id 83 and product_type 1 appear only on this entry.
            new_zwave_settings_device.product_id.Add(83)
            new_zwave_settings_device.product_type.Add(1)
            new_zwave_settings_device.default_device_name_for_ui = "QUBINO Flush Dimmer 0-10v"
            ' One step is 10 ms, so 100 means 1 second.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming Time Remote (10 msec step)", control_type_value.textbox, "Value", 65, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Added with one 2-byte item, parameter 65.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Tenth entry. Manufacturer 271 appears again later with product_id 8192.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Fibaro Motion Sensor"
            new_zwave_settings_device.manufacturer_id = 271
            ' Both the id list and the type list hold two values for this entry.
            new_zwave_settings_device.product_id.Add(8193)
            new_zwave_settings_device.product_id.Add(4097)
            ' These two types, 2048 and 2049, go with the two product ids above.
            new_zwave_settings_device.product_type.Add(2048)
            new_zwave_settings_device.product_type.Add(2049)
            new_zwave_settings_device.default_device_name_for_ui = "Fibaro Motion Sensor"
            ' Lower values are more sensitive, and 8 is the lowest allowed.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Sensitivity (8-255) (lower=more sensitive)", control_type_value.textbox, "Value", 1, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Blind time 0-15 fits in one byte.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Blind Time (0-15)", control_type_value.textbox, "Value", 2, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 3, four choices.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Detection Pulse Counter", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' The key is one less than the pulse count: 0 is 1 pulse and 3 is 4 pulses.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "1 Pulses"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "2 Pulses"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "3 Pulses"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "4 Pulses"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, four choices.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Detection Window Time", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' The window is (key + 1) × 4 seconds, so 0 is 4 s and 3 is 16 s.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "4 Seconds"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "8 Seconds"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "12 Seconds"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "16 Seconds"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 32767 is the largest signed two-byte value. Example: 30 cancels the alarm 30 seconds
            ' after motion stops.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Detection Alarm Cancellation Delay (1-32767) (seconds)", control_type_value.textbox, "Value", 6, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Tamper Sensitivity (0-121) (0.08g-2g every 0.01g)", control_type_value.textbox, "Value", 20, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 200 sends a report after a 200 lux change. The top of 32767 needs 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Illumination Report Threshold (0-32767 (lux))", control_type_value.textbox, "Value", 40, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 0-32767 range and 2-byte size as the threshold above.
            new_zwave_settings_item = New ZwaveSettingItem("Illumination Report Interval (0-32767)", control_type_value.textbox, "Value", 42, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The value is in tenths of a degree: 1 means 0.1 C and 255 means 25.5 C.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Report Threshold (0-255 (.1-25.5 C 0.1 step))", control_type_value.textbox, "Value", 60, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Measure interval, parameter 62, uses the same 2-byte range.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Measure Interval (0-32767)", control_type_value.textbox, "Value", 62, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Report interval, parameter 64, again 0-32767 in 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Report Interval (0-32767)", control_type_value.textbox, "Value", 64, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A percentage from 0 to 100 fits in one byte.
            new_zwave_settings_item = New ZwaveSettingItem("LED Brightness (0-100%)", control_type_value.textbox, "Value", 81, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 271, product_id 8193/4097 entry ends with 13 items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Eleventh entry, manufacturer 134 with product_id 130.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "AEOTEC WallMote"
            new_zwave_settings_device.manufacturer_id = 134
            new_zwave_settings_device.product_id.Add(130)
            ' product_type 258 is shared with the manufacturer 881 and manufacturer 271 entries.
            new_zwave_settings_device.product_type.Add(258)
            new_zwave_settings_device.default_device_name_for_ui = "AEOTEC WallMote"
            ' Parameters 1, 2 and 3 are plain toggles: 0 Disable, 1 Enabled.
            new_zwave_settings_item = New ZwaveSettingItem("Touch Sound", control_type_value.droplist, "Value", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 2, same toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Touch Vibration", control_type_value.droplist, "Value", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 3, same toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Button Slide", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4 decides what a touch reports.
            new_zwave_settings_item = New ZwaveSettingItem("Report Type on Touch", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Send Nothing"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Send Central Scene"))
            ' The keys skip 2; only 0, 1 and 3 are offered.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Send Central Scene and Configuration Report"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 20 warns when the battery reaches 20 percent.
            new_zwave_settings_item = New ZwaveSettingItem("Low Battery Value (10-50 (%))", control_type_value.textbox, "Value", 39, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with five items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twelfth entry, manufacturer 12, product_id 12 with product_type 513.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer Floodlight Sensor G2"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(12)
            ' Under manufacturer 12, product_type 513 also appears with product_id 11, 10, 8 and
            ' 9. Only the product_id separates those entries.
            new_zwave_settings_device.product_type.Add(513)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Floodlight Sensor G2"
            ' 720 seconds is 12 minutes, which exceeds one byte, so size 2.
            new_zwave_settings_item = New ZwaveSettingItem("On Time (8-720 Seconds)", control_type_value.textbox, "Value", 1, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 900 exceeds 255, so size 2.
            new_zwave_settings_item = New ZwaveSettingItem("LUX Sensor Threshold (10-900=LUX values under this setting will allow motion to control load)", control_type_value.textbox, "Value", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 1440 minutes is one day. Example: 60 reports every hour.
            new_zwave_settings_item = New ZwaveSettingItem("Luminance/Temp Report Interval (0-1440 Minutes)", control_type_value.textbox, "Value", 3, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Notification Report on Motion", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Key 1 is listed before key 0.
            new_zwave_settings_item = New ZwaveSettingItem("Load Control Mode", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Load is controlled by Z-Wave and Motion/Lux"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Load is controlled by Z-Wave only"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 6: key 0 lets both LUX and motion control the load, key 1 only LUX.
            new_zwave_settings_item = New ZwaveSettingItem("Load Control by Sensor", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Load is controlled by LUX and Motion"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Load is controlled by LUX only"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 7 takes a single byte. Key 0 is no offset, and 1 to 100 are +0.1 to +10.0
            ' in tenths of a degree. Negative offsets are stored as 256 minus the tenths, the
            ' one-byte two's complement form: -0.5 is 256 - 5 = 251 and -10.0 is 156. The positive
            ' keys (1-100) and negative keys (156-255) never overlap each other or 0.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Offset Fahrenheit", control_type_value.droplist, "Value", 7, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' Key 0 comes first, then the positive keys, then the negative ones.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Offset"))
            ' i accumulates 0.1 in binary floating point and drifts slightly off each tenth. CInt
            ' rounds i * 10 to the nearest whole number, which keeps the keys exact, so truncating
            ' instead would shift some keys by one. Labels use the current culture, so some
            ' locales show a comma as the decimal mark.
            For i As Double = 0.1 To 10 Step 0.1
                ' Each label is a plus sign followed by the value with one decimal, e.g. "+2.5"
                ' for key 25.
                new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(CInt(i * 10), "+" & i.ToString("0.0")))
            Next
            ' Runs after the positive walk, so the list reads 0, then 1 to 100, then 255 down to
            ' 156.
            For i As Double = 0.1 To 10 Step 0.1
                ' This is the same walk for negative offsets. 0.1 gives key 255 and 1.0 gives 246.
                new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(CInt(256 - (i * 10)), "-" & i.ToString("0.0")))
            Next
            ' The offset item is added with all 201 options.
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 8, three ranges, keys 0 to 2.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Sensitivity", control_type_value.droplist, "Value", 8, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Low (20 ft)"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Med (32 ft)"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "High (65 ft)"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The product_id 12 entry ends with seven items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Thirteenth entry, manufacturer 12, product_id 11, product_type 513.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer Floodlight Sensor"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(11)
            new_zwave_settings_device.product_type.Add(513)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Floodlight Sensor"
            ' Same 8-720 second On Time item, parameter 1 with 2 bytes, as the product_id 12
            ' entry.
            new_zwave_settings_item = New ZwaveSettingItem("On Time (8-720 Seconds)", control_type_value.textbox, "Value", 1, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' One parameter carries three modes: 255 is motion only, 30-200 is motion plus a LUX
            ' threshold, and 0 is no load control. It uses size 2 although every value stays
            ' within 255.
            new_zwave_settings_item = New ZwaveSettingItem("Sensor Load Control (255=Motion Only, 30-200=Motion + LUX, 0=No Load Control)", control_type_value.textbox, "Value", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 60 reports luminance once an hour. 1440 needs 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Luminance Report Interval (0-1440 Minutes)", control_type_value.textbox, "Value", 3, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with three textbox items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Fourteenth entry, manufacturer 634 again, product_id 13.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "ZOOZ ZEN15 Power Switch"
            new_zwave_settings_device.manufacturer_id = 634
            new_zwave_settings_device.product_id.Add(13)
            new_zwave_settings_device.product_type.Add(257)
            new_zwave_settings_device.default_device_name_for_ui = "ZOOZ ZEN15 Power Switch"
            ' Parameter 20, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Overload Protection", control_type_value.droplist, "Value", 20, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 21, three choices: 0 last state, 1 on, 2 off.
            new_zwave_settings_item = New ZwaveSettingItem("Recovery After Power Failure", control_type_value.droplist, "Value", 21, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Last State"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Turns On"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Stays Off"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 24, three notification choices, keys 0 to 2.
            new_zwave_settings_item = New ZwaveSettingItem("On/Off Status Change Notifications", control_type_value.droplist, "Value", 24, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Notifications"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Send Notification for manual and remote control"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Send Notification only for local control"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 65535 is the largest unsigned two-byte value, matching size 2 here.
            new_zwave_settings_item = New ZwaveSettingItem("Watts Value Reporting Threshold (0-65535 watts) (0=No Report)", control_type_value.textbox, "Value", 151, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A percentage from 0 to 255 fits in one byte, and 0 turns it off.
            new_zwave_settings_item = New ZwaveSettingItem("Watts Percentage Reporting Threshold (0-255 %) (0=No Report)", control_type_value.textbox, "Value", 152, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 2678400 is 31 days in seconds (31 × 86400), which needs the 4-byte size.
            new_zwave_settings_item = New ZwaveSettingItem("KWH Report Frequency (5-2678400 seconds) (0=No Report)", control_type_value.textbox, "Value", 172, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 4-byte range as parameter 172.
            new_zwave_settings_item = New ZwaveSettingItem("Voltage Report Frequency (5-2678400 seconds) (0=No Report)", control_type_value.textbox, "Value", 173, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 174, again 4 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Amps Report Frequency (5-2678400 seconds) (0=No Report)", control_type_value.textbox, "Value", 174, 4)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 634, product_id 13 entry ends with eight items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Fifteenth entry, manufacturer 12, product_id 1, product_type 515.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-FC200+ Fan Controller"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(1)
            new_zwave_settings_device.product_type.Add(515)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-FC200+ Fan Controller"
            ' For this fan controller, key 0 means the LED is on when the load is off. The dimmers
            ' word the same parameter differently.
            new_zwave_settings_item = New ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "On if Load is Off"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "On if Load is On"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, Normal/Reverse, the same table as on the other manufacturer 12 entries
            ' above.
            new_zwave_settings_item = New ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reverse"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Supported Speeds", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' 0 selects 3 speeds and 1 selects 4 speeds.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "3 Speed"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "4 Speed"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, 0 Disable and 1 Enabled.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same seven-color table, keys 0 to 6, as parameter 14 on the product_id 16438/16439
            ' entry.
            new_zwave_settings_item = New ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "White"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 5 gives a 500 ms blink period, and 0 is the bottom of the range.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with seven items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Sixteenth entry, manufacturer 12, product_id 12342, product_type 17479.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-WD200+ Dimmer"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(12342)
            new_zwave_settings_device.product_type.Add(17479)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-WD200+ Dimmer"
            ' For this entry both labels describe the LED while the load is on.
            new_zwave_settings_item = New ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off if Load is On"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "On if Load is On"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, Normal/Reverse.
            new_zwave_settings_item = New ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reverse"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Local ramp, parameter 12, is added before remote ramp, parameter 11.
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Local Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 12, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Remote Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 11, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The firmware requirement exists only in the label. No version_range is set, unlike
            ' the HS-WD100+ items. Keys 1 to 14 each map to one percentage, and there is no 0.
            new_zwave_settings_item = New ZwaveSettingItem("Low Dimming Threshold (firmware 5.14 or later)", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' Key 1 maps to 6.5 percent, the lowest threshold, and key 14 to 20 percent.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "6.5%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "8%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "9%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "10%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "11%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "12%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "13%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "14%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "15%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "16%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "17%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "18%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "19%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "20%"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Key 1 is listed before key 0 here as well.
            new_zwave_settings_item = New ZwaveSettingItem("Faster Response/Disable Multitap (firmware 5.12 or later)", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, status mode toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Default LED color: seven colors, keys 0 to 6.
            new_zwave_settings_item = New ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "White"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Blink frequency, parameter 30, one byte in 100 ms units.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The product_id 12342 entry ends with nine items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' This entry repeats the HS-WD200+ items exactly under manufacturer 869 with
            ' product_id and product_type 0. A change to one of the two tables has to be made in
            ' both.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-WD200+ Dimmer PROTO"
            new_zwave_settings_device.manufacturer_id = 869
            ' product_id and product_type are both 0 for this entry.
            new_zwave_settings_device.product_id.Add(0)
            new_zwave_settings_device.product_type.Add(0)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-WD200+ Dimmer PROTO"
            ' From here on, this entry's items follow the same order and values as the entry just
            ' above.
            new_zwave_settings_item = New ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off if Load is On"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "On if Load is On"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reverse"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Local Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 12, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Ramp Rate for Remote Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 11, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 14-key threshold table, keys 1 to 14.
            new_zwave_settings_item = New ZwaveSettingItem("Low Dimming Threshold (firmware 5.14 or later)", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "6.5%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "8%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "9%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "10%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "11%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "12%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "13%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "14%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "15%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "16%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(11, "17%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(12, "18%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(13, "19%"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(14, "20%"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Faster Response/Disable Multitap (firmware 5.12 or later)", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, matching the entry above.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "White"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The manufacturer 869 entry ends with the same nine items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Eighteenth entry, manufacturer 12, product_id 12341, product_type 17479.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer HS-WS200+ Switch"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(12341)
            new_zwave_settings_device.product_type.Add(17479)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer HS-WS200+ Switch"
            ' Parameter 3 uses the same two labels as the product_id 12342 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Off if Load is On"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "On if Load is On"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, Normal/Reverse.
            new_zwave_settings_item = New ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Reverse"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This is the same parameter 6 as the HS-WD200+ "Faster Response/Disable Multitap"
            ' item, labelled from the other side. Here the label describes multitap itself, so 0
            ' reads Enabled. There the label describes disabling it, so 1 reads Enabled.
            new_zwave_settings_item = New ZwaveSettingItem("Multitap (firmware 5.12 or later)", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Enabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Disabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, status mode toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Default LED color, keys 0 to 6.
            new_zwave_settings_item = New ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "White"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Red"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Green"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Blue"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Magenta"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Yellow"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Cyan"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Blink frequency, parameter 30, one byte.
            new_zwave_settings_item = New ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with six items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Nineteenth entry, manufacturer 12, product_id 1, product_type 514.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer Flex Sensor"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(1)
            new_zwave_settings_device.product_type.Add(514)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Flex Sensor"
            ' Key 0 is High, so sensitivity falls as the key rises.
            new_zwave_settings_item = New ZwaveSettingItem("Light Sensitivity (When using light detection cable)", control_type_value.droplist, "Value", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "High"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Low"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, buzzer toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Notification Buzzer", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 60 reports every minute on line power. 255 seconds is the most one byte
            ' holds.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Reporting Interval when on Line Power (30-255 Seconds) (Reports every 60 min on battery)", control_type_value.textbox, "Value", 3, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 5 waits five seconds before reporting a light change.
            new_zwave_settings_item = New ZwaveSettingItem("Light Detection Delay (0-20 Seconds) (When using light detection cable)", control_type_value.textbox, "Value", 5, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The keys are not in interval order: 1 is 5 minutes, 0 is 10 and 2 is 30.
            new_zwave_settings_item = New ZwaveSettingItem("Water Detection Beep Frequency (When using water detection cable)", control_type_value.droplist, "Value", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Every 10 Minutes"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Every 5 minutes"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Every 30 minutes"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with five items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twentieth entry, manufacturer 12, product_id 10, product_type 513.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer Leak Sensor HS-LS100+"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(10)
            new_zwave_settings_device.product_type.Add(513)
            ' The UI name drops the model number that Title carries.
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Leak Sensor"
            ' Parameter 14, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable Basic Set Command to device in group 2", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Reverse Basic Set Command to device in group 2", control_type_value.droplist, "Value", 15, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' 0 sends 255 and 1 sends 0.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Send 255"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Send 0"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 30 repeats the leak alarm every 30 minutes. 255 is the largest value one
            ' byte holds.
            new_zwave_settings_item = New ZwaveSettingItem("Leak Alarm Interval (0-255 minutes)", control_type_value.textbox, "Value", 17, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 18 on this entry.
            new_zwave_settings_item = New ZwaveSettingItem("Device Moved Notification", control_type_value.droplist, "Value", 18, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 19 has three entries, one per firmware range. In 1.0-1.2 the value is
            ' plain minutes. In 1.3 it is tens of minutes from 3 upward. In 1.4-1.9 it is the
            ' same, but 0 also disables reporting. "1.3-1.3" is a single version. Example for 1.3
            ' and later: 6 means 60 minutes.
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Report Interval (0-255 minutes)", control_type_value.textbox, "Value", 19, 1)
            ' In this range the value is plain minutes, so 30 means 30 minutes.
            new_zwave_settings_item.version_range = "1.0-1.2"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Report Interval (3-240) (x10 for total minutes, 3=30 min)", control_type_value.textbox, "Value", 19, 1)
            ' Here 3 is the lowest value, giving 30 minutes, and 240 gives 2400 minutes, which is
            ' 40 hours.
            new_zwave_settings_item.version_range = "1.3-1.3"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Temperature Report Interval (0 or 3-240) (x10 for total minutes, 3=30 min, 0=disabled)", control_type_value.textbox, "Value", 19, 1)
            ' The third range picks up right after the single 1.3 version.
            new_zwave_settings_item.version_range = "1.4-1.9"
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 2570 exceeds one byte, so size 2.
            new_zwave_settings_item = New ZwaveSettingItem("High Temperature Trigger Value (670-2570) (-67 to 257 degrees F)", control_type_value.textbox, "Value", 20, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The low trigger uses the same range and 2-byte size as parameter 20.
            new_zwave_settings_item = New ZwaveSettingItem("Low Temperature Trigger Value (670-2570) (-67 to 257 degrees F)", control_type_value.textbox, "Value", 22, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 24, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Blink LED When Alarm Triggered", control_type_value.droplist, "Value", 24, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Example: 20 warns at 20 percent battery.
            new_zwave_settings_item = New ZwaveSettingItem("Low Battery Notification (10-50 (%))", control_type_value.textbox, "Value", 32, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 23 is added after parameter 32; the order follows this code, not the
            ' parameter numbers.
            new_zwave_settings_item = New ZwaveSettingItem("Send Binary Sensor Report for Water", control_type_value.droplist, "Value", 23, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with 12 items, three of them for parameter 19.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-first entry, manufacturer 12, product_id 8, product_type 513.
            new_zwave_settings_device = New ZwaveSettingsDevice
            ' This entry has no items and only supplies the default device name.
            new_zwave_settings_device.Title = "HomeSeer Door/Window Sensor"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(8)
            new_zwave_settings_device.product_type.Add(513)
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Door/Window Sensor"
            ' Added with no items and no child names.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-second entry, manufacturer 12, product_id 9, product_type 513.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "HomeSeer Motion Sensor"
            new_zwave_settings_device.manufacturer_id = 12
            new_zwave_settings_device.product_id.Add(9)
            new_zwave_settings_device.product_type.Add(513)
            ' Child names are keyed by COMMANDCLASS; NOTIFICATION here gets "Motion".
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.NOTIFICATION, "Motion"))
            ' The UI name is the same text as Title.
            new_zwave_settings_device.default_device_name_for_ui = "HomeSeer Motion Sensor"
            ' Size 2 allows up to 65535 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("PIR Timeout Duration (0-65535 seconds)", control_type_value.textbox, "Value", 18, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The keys equal the labels, 1 to 8, and there is no 0.
            new_zwave_settings_item = New ZwaveSettingItem("PIR Sensitivity (higher is more sensitive)", control_type_value.droplist, "Value", 12, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "1"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "2"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "3"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "4"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "5"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "6"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "7"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "8"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 14, with the same label and options as on the product_id 10 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Enable Basic Set Command to device in group 2", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 19, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable Binary Sensor for Motion", control_type_value.droplist, "Value", 19, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 15: key 0 sends 255, key 1 sends 0, as on the product_id 10 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Reverse Basic Set Command to device in group 2", control_type_value.droplist, "Value", 15, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Send 255"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Send 0"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This notification is parameter 17 here but 18 on the product_id 10 entry, so the two
            ' item lists cannot be swapped.
            new_zwave_settings_item = New ZwaveSettingItem("Device Moved Notification", control_type_value.droplist, "Value", 17, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The low battery item is parameter 32, 10-50 percent, as on the product_id 10 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Low Battery Notification (10-50 (%))", control_type_value.textbox, "Value", 32, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with seven items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-third entry, manufacturer 99, product_id 12595, product_type 18771.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "GE-Jasco Motion Sensor"
            new_zwave_settings_device.manufacturer_id = 99
            new_zwave_settings_device.product_id.Add(12595)
            new_zwave_settings_device.product_type.Add(18771)
            new_zwave_settings_device.default_device_name_for_ui = "GE-Jasco Motion Sensor"
            ' On this GE sensor 1 is Low and 3 is High. The GE-Jasco switch sensors below use the
            ' opposite order for parameter 13.
            new_zwave_settings_item = New ZwaveSettingItem("PIR Sensitivity", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Low"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "High"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 1 to 60 are minutes, and 255 alone means 5 seconds.
            new_zwave_settings_item = New ZwaveSettingItem("PIR Timeout Duration (1 min to 60 min or 255=5 seconds)", control_type_value.textbox, "Value", 18, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 28, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("LED Enable with PIR Trigger", control_type_value.droplist, "Value", 28, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with three items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-fourth entry, manufacturer 99.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "GE-Jasco Dimmer Switch-Sensor"
            new_zwave_settings_device.manufacturer_id = 99
            ' product_id 12340 also appears on the HS-WD100+ and "Dimmer" entries. Here
            ' product_type 18765 and manufacturer 99 differ.
            new_zwave_settings_device.product_id.Add(12340)
            new_zwave_settings_device.product_type.Add(18765)
            ' The UI name is the same text as Title.
            new_zwave_settings_device.default_device_name_for_ui = "GE-Jasco Dimmer Switch-Sensor"
            ' For 1, 5, 15 and 30 the key is the timeout in minutes. 0 means 5 seconds and 255
            ' disables the timeout.
            new_zwave_settings_item = New ZwaveSettingItem("Sensor Timeout", control_type_value.droplist, "Time", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "5 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "1 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "5 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(15, "15 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(30, "30 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(255, "Disable"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Textbox items can also carry range_start and range_end. Here they are 1 and 255,
            ' with a 2-byte size.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming steps (1-255)", control_type_value.textbox, "Steps", 10, 2)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Range 1 to 99, one byte.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming steps/levels with ALL ON/OFF (1-99)", control_type_value.textbox, "Steps", 11, 1)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 99
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Range 1 to 255, two bytes, like parameter 10.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming timing of steps with ALL ON/OFF (1-255)", control_type_value.textbox, "Steps", 12, 2)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, keys 1 to 3.
            new_zwave_settings_item = New ZwaveSettingItem("Sensor Sensitivity", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "High"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Low"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 14, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Light Sensing", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Size 2, with keys jumping from 4 to 110.
            new_zwave_settings_item = New ZwaveSettingItem("Reset Cycle", control_type_value.droplist, "Value", 15, 2)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "10 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "20 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "30 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "45 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(110, "27 Min"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 16, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Switch Mode", control_type_value.droplist, "Value", 16, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Switch Level (0-99)", control_type_value.textbox, "Level", 17, 1)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 18: 0 Fast, 1 Slow.
            new_zwave_settings_item = New ZwaveSettingItem("Dim Up Rate", control_type_value.droplist, "Value", 18, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Fast"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Slow"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 19 picks the exclusion mode, key 0 or 1.
            new_zwave_settings_item = New ZwaveSettingItem("Exclusion Mode", control_type_value.droplist, "Value", 19, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal Exclusion"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Alternate Exclusion"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 255 is a special value outside the 0-99 level range.
            new_zwave_settings_item = New ZwaveSettingItem("Associated Light Brightness (0-99 or 255 for default)", control_type_value.textbox, "Level", 2, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Keys 1 to 3, with no 0.
            new_zwave_settings_item = New ZwaveSettingItem("Operation Mode", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Manual"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Vacancy"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Occupancy"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Association Mode", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 5, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Invert Switch", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 6, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Motion Sensor Enable", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The remote step range is 1 to 99 in one byte. Its timing, parameter 8, takes 1 to
            ' 255 in two bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming steps/levels remote (1-99)", control_type_value.textbox, "Steps", 7, 1)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 99
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Dimming timing steps/levels remote (1-255)", control_type_value.textbox, "Steps", 8, 2)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 9, range 1 to 99, one byte.
            new_zwave_settings_item = New ZwaveSettingItem("Dimming adjust steps levels (1-99)", control_type_value.textbox, "Steps", 9, 1)
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 99
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with 19 items, one for each parameter from 1 to 19.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-fifth entry, manufacturer 99, product_id 12338, product_type 18765.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "GE-Jasco Switch-Sensor"
            new_zwave_settings_device.manufacturer_id = 99
            new_zwave_settings_device.product_id.Add(12338)
            new_zwave_settings_device.product_type.Add(18765)
            new_zwave_settings_device.default_device_name_for_ui = "GE-Jasco Switch-Sensor"
            ' Same timeout table as on the product_id 12340, type 18765 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Sensor Timeout", control_type_value.droplist, "Time", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "5 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "1 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "5 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(15, "15 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(30, "30 Min"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(255, "Disable"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 13, keys 1 to 3 as on that entry.
            new_zwave_settings_item = New ZwaveSettingItem("Sensor Sensitivity", control_type_value.droplist, "Value", 13, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "High"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Low"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Light Sensing", control_type_value.droplist, "Value", 14, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same six keys, jumping from 4 to 110, as on that entry.
            new_zwave_settings_item = New ZwaveSettingItem("Reset Cycle", control_type_value.droplist, "Value", 15, 2)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "10 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "20 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "30 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "45 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(110, "27 Min"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 19, exclusion mode.
            new_zwave_settings_item = New ZwaveSettingItem("Exclusion Mode", control_type_value.droplist, "Value", 19, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Normal Exclusion"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Alternate Exclusion"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 2, the same 0-99 or 255 textbox.
            new_zwave_settings_item = New ZwaveSettingItem("Associated Light Brightness (0-99 or 255 for default)", control_type_value.textbox, "Level", 2, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 3, keys 1 to 3.
            new_zwave_settings_item = New ZwaveSettingItem("Operation Mode", control_type_value.droplist, "Value", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Manual"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Vacancy"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Occupancy"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Association Mode", control_type_value.droplist, "Value", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Invert Switch", control_type_value.droplist, "Value", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Motion Sensor Enable", control_type_value.droplist, "Value", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with ten items. It has none of parameters 7 to 12 or 16 to 18 that
            ' the product_id 12340, type 18765 entry lists.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-sixth entry, manufacturer 271, product_id 8192, product_type 258.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Fibaro Dimmer 2"
            new_zwave_settings_device.manufacturer_id = 271
            new_zwave_settings_device.product_id.Add(8192)
            new_zwave_settings_device.product_type.Add(258)
            new_zwave_settings_device.default_device_name_for_ui = "Fibaro Dimmer 2"
            ' range uses range_start and range_end instead of an options list. Here that spans 1
            ' to 100.
            new_zwave_settings_item = New ZwaveSettingItem("Active Power Reports, % change to report", control_type_value.droplist, "%", 50, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            ' With range_start 1 and range_end 100, the list offers 100 values. Example: choosing
            ' 10 reports on a 10 percent change.
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 100
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 32767 is the largest signed two-byte value.
            new_zwave_settings_item = New ZwaveSettingItem("Periodic active power and energy reports", control_type_value.textbox, "Seconds", 52, 2)
            ' Textbox with limits 1 to 32767. Example: 3600 reports once an hour.
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 32767
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' One step is 0.01 kWh: 100 means 1 kWh and 255 means 2.55 kWh.
            new_zwave_settings_item = New ZwaveSettingItem("Energy Reports (energy change to send report, 1=.01kwh, 255=2.55kwh)", control_type_value.droplist, "Kwh", 53, 2)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            ' Range 1 to 255, 255 choices, stored in 2 bytes.
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 28, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable scene activation capability", control_type_value.droplist, "Value", 28, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with four items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-seventh entry, manufacturer 543, product_id 260, product_type 3.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome Mouse Trap"
            new_zwave_settings_device.manufacturer_id = 543
            new_zwave_settings_device.product_id.Add(260)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome Mouse Trap"
            ' The range covers every value from 0 to 255 (256 entries), though the label gives
            ' meaning only to 0, 1-99 and 255.
            new_zwave_settings_item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when trap is tripped (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 0
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Keys 1 and 2, with no 0.
            new_zwave_settings_item = New ZwaveSettingItem("Firing mode,", control_type_value.droplist, "Mode", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Continuous"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Burst"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 360 seconds exceeds one byte, so size 2.
            new_zwave_settings_item = New ZwaveSettingItem("High voltage duration time (100-360 seconds)", control_type_value.textbox, "Seconds", 3, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Up to 255 hours fits in one byte. Example: 24 blinks for a day.
            new_zwave_settings_item = New ZwaveSettingItem("LED Alarm duration, amount of time LED blinks after trap is tripped (1-255 hours)", control_type_value.textbox, "Hours", 5, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Two children are named by command class: SENSORBINARY gets "Trap Status" and
            ' NOTIFICATION gets "Arming Notification".
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SENSORBINARY, "Trap Status"))
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.NOTIFICATION, "Arming Notification"))
            ' This entry ends with five items and two child names.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Twenty-eighth entry, manufacturer 543, product_id 133, product_type 3.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome Water Sensor"
            new_zwave_settings_device.manufacturer_id = 543
            new_zwave_settings_device.product_id.Add(133)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome Water Sensor"
            ' Parameter 5, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable audible alarm", control_type_value.droplist, "Mode", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 6, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable water detector", control_type_value.droplist, "Mode", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A range from 0 to 255, like parameter 1 on the product_id 260 entry.
            new_zwave_settings_item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when water is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 7, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 0
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry names only the SENSORBINARY child.
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SENSORBINARY, "Water Sensor"))
            ' This entry ends with three items.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome Door Sensor"
            ' This sensor is listed twice, under manufacturer 600 here and 543 in the copy below.
            ' Both entries are added together after the copy is built.
            new_zwave_settings_device.manufacturer_id = 600
            ' Both door sensor entries use product_id 130 and product_type 3.
            new_zwave_settings_device.product_id.Add(130)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome Door Sensor"
            ' 65535 is the largest unsigned two-byte value. Example: 300 sends the off command
            ' after five minutes.
            new_zwave_settings_item = New ZwaveSettingItem("BASIC SET Off Delay. The time after which the device will send a BASIC SET (0) to the device in group 2 (1-65535 seconds)", control_type_value.textbox, "Seconds", 1, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A range from 0 to 255.
            new_zwave_settings_item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 after off delay (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 0
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Time sensor will beep and light LED when water is detected (1-255 minutes)", control_type_value.droplist, "Minutes", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Time sensor remains quiet between each reminder alarm (1-255 minutes)", control_type_value.droplist, "Minutes", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Time sensor beeps before it is muted (10-255 seconds)", control_type_value.droplist, "Seconds", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' range_start 5 matches the label's lower bound.
            new_zwave_settings_item = New ZwaveSettingItem("Length of each beep after initial alarm (5-255 seconds)", control_type_value.droplist, "Seconds", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 5
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' These two child names are added only after all items are in place.
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SENSORBINARY, "Door Sensor"))
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.NOTIFICATION, "Door Notification"))
            ' The second entry takes its item list from the first but gets no default_child_names.
            ' Only the manufacturer 600 entry carries the "Door Sensor" and "Door Notification"
            ' names.
            Dim new_zwave_settings_device2 As ZwaveSettingsDevice
            ' The second entry copies the Title, UI name, product_id and product_type of the
            ' first, but uses manufacturer 543.
            new_zwave_settings_device2 = New ZwaveSettingsDevice
            new_zwave_settings_device2.Title = "Dome Door Sensor"
            new_zwave_settings_device2.manufacturer_id = 543
            new_zwave_settings_device2.product_id.Add(130)
            new_zwave_settings_device2.product_type.Add(3)
            new_zwave_settings_device2.default_device_name_for_ui = "Dome Door Sensor"
            ' This line runs after the last item is added to the first entry, so the copy receives
            ' the full item list; items added to the first entry after this point are not covered
            ' by this assignment.
            new_zwave_settings_device2.ZwaveSettingItems = new_zwave_settings_device.ZwaveSettingItems
            ' The manufacturer 600 entry enters the catalogue before the 543 one.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' The second entry is added straight after the first, so the two sit next to each
            ' other in the catalogue.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device2)
            ' Thirtieth entry, manufacturer 543, product_id 131, product_type 3.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome Motion Detector"
            new_zwave_settings_device.manufacturer_id = 543
            new_zwave_settings_device.product_id.Add(131)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome Motion Detector"
            ' The range runs from 8 to 255, 248 entries, and 8 is the most sensitive.
            new_zwave_settings_item = New ZwaveSettingItem("Sensitivity Level (8-255) (8=highest sensitivity)", control_type_value.droplist, "Level", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 8
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 600 seconds exceeds one byte, so size 2.
            new_zwave_settings_item = New ZwaveSettingItem("Motion timeout delay (amount of time before sensor sends NO MOTION command back to controller or group 2, 5-600 seconds)", control_type_value.textbox, "Seconds", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Value sent with BASIC SET to group 2 when motion is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 3, 1)
            ' A range from 0 to 255, 256 choices.
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 0
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 4, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable motion detector", control_type_value.droplist, "Mode", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 5-1000 lux needs the 2-byte size.
            new_zwave_settings_item = New ZwaveSettingItem("If ambient light mode is enabled, and the LUX level is under this level, a BASIC SET will be sent to group 2 when motion is detected (5-1000 lux)", control_type_value.textbox, "Lux", 5, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Range 1 to 8, eight choices.
            new_zwave_settings_item = New ZwaveSettingItem("Retrigger interval. Motion detected commands are delayed by this value (1-8 seconds)", control_type_value.droplist, "Seconds", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 8
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 36000 seconds is ten hours, which fits in 2 bytes.
            new_zwave_settings_item = New ZwaveSettingItem("Light sensing interval. Time between successive ambient light level reports (60-36000 seconds)", control_type_value.textbox, "Seconds", 7, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 8, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable ambient light mode, report LUX value to group 2", control_type_value.droplist, "Mode", 8, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' A 0-255 lux change fits in one byte.
            new_zwave_settings_item = New ZwaveSettingItem("Minumum LUX change in order to report a LUX level to controller (0-255 in LUX)", control_type_value.textbox, "Lux Change", 9, 1)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 10, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable LED, if enabled, LED will flash when motion is detected", control_type_value.droplist, "Mode", 10, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Two child names: SENSORBINARY and NOTIFICATION.
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SENSORBINARY, "Motion Sensor"))
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.NOTIFICATION, "Motion Notification"))
            ' This entry ends with ten items, parameters 1 to 10.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Thirty-first entry, manufacturer 543, product_id 135, product_type 3.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome On-Off Plug"
            new_zwave_settings_device.manufacturer_id = 543
            new_zwave_settings_device.product_id.Add(135)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome On-Off Plug"
            ' Parameter 1, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable meter periodic reports", control_type_value.droplist, "Mode", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Perodic Reports"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Report at interval"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 0-65535 fits 2 bytes. Example: 300 reports every five minutes.
            new_zwave_settings_item = New ZwaveSettingItem("Amount of time between meter reports to group 1, in seconds 0-65535", control_type_value.textbox, "Seconds", 2, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The warning level in parameter 4 must be set below this cutoff. Each list offers 1
            ' to 16 independently.
            new_zwave_settings_item = New ZwaveSettingItem("Max current before power is cut (1-16 amps)", control_type_value.droplist, "Mode", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 16
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Max current before LED flashes yellow (1-16) (must be less than max cut off value)", control_type_value.droplist, "Mode", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 16
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 5, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disabled"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Range 1 to 100. Example: 10 reports on a 10 percent change in current.
            new_zwave_settings_item = New ZwaveSettingItem("Send a meter report if amperage changes by this amount (1-100%)", control_type_value.droplist, "%", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 1
            new_zwave_settings_item.range_end = 100
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 7: 0 powers on off, 1 restores the last state.
            new_zwave_settings_item = New ZwaveSettingItem("Remember last power state when powering on", control_type_value.droplist, "Mode", 7, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Don't remember, power on OFF"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Remember"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 8 turns on the timer, and parameter 9 below sets its length.
            new_zwave_settings_item = New ZwaveSettingItem("Timer function, automatically turn OFF after set time", control_type_value.droplist, "Mode", 8, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disalbed"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enabled"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Size 2 allows up to 65535 minutes, about 45.5 days.
            new_zwave_settings_item = New ZwaveSettingItem("Timer function, turn off after number of minutes (1-65535)", control_type_value.textbox, "Minutes", 9, 2)
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 10, a 0/1 toggle.
            new_zwave_settings_item = New ZwaveSettingItem("Enable/Disable button on unit", control_type_value.droplist, "Mode", 10, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "Disable Button"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Enable Button"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' This entry ends with ten items, parameters 1 to 10.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
            ' Thirty-second entry, manufacturer 543, product_id 136, product_type 3.
            new_zwave_settings_device = New ZwaveSettingsDevice
            new_zwave_settings_device.Title = "Dome Siren"
            new_zwave_settings_device.manufacturer_id = 543
            new_zwave_settings_device.product_id.Add(136)
            new_zwave_settings_device.product_type.Add(3)
            new_zwave_settings_device.default_device_name_for_ui = "Dome Siren"
            ' Parameter 7 picks which sound plays. Parameters 5, 1, 2 and 8 configure the siren,
            ' and 6, 4, 3 and 9 configure the chime.
            new_zwave_settings_item = New ZwaveSettingItem("Operation mode, which sound to use (siren or chime)", control_type_value.droplist, "Level", 7, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            ' Keys 1 and 2, with no 0.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Siren (primary sound)"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Chime (secondary sound"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Ten sounds, keys 1 to 10. Parameter 6 below repeats the same table for the chime.
            new_zwave_settings_item = New ZwaveSettingItem("Sound for siren when in siren mode (primary sound)", control_type_value.droplist, "Sound", 5, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Ding Dong"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Sound 2"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Westminster"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Ding Dong Ding Dong"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Sound 5"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Sound 6"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Siren"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "Buzzer"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "Beep Beep"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "Beep"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Volume keys 1 to 3. Parameter 4 repeats them for the chime.
            new_zwave_settings_item = New ZwaveSettingItem("Siren sound volume level (primary notification)", control_type_value.droplist, "Level", 1, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Low"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "High"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            new_zwave_settings_item = New ZwaveSettingItem("Siren sound notification length (primary sound)", control_type_value.droplist, "Time", 2, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "30 Sec"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "1 Minute"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "5 Minutes"))
            ' 255 means until the battery is depleted, so the keys jump from 3 to 255.
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(255, "Until battery is depleted"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 8, flash off (0) or on (1).
            new_zwave_settings_item = New ZwaveSettingItem("Flashing LED Ring for Siren (primary notification)", control_type_value.droplist, "Mode", 8, 1)
            new_zwave_settings_item.control_type = control_type_value.droplist
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Flash"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Flash"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same ten-sound table as parameter 5.
            new_zwave_settings_item = New ZwaveSettingItem("Sound for chime when in chime mode (secondary sound)", control_type_value.droplist, "Sound", 6, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Ding Dong"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Sound 2"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "Westminster"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(4, "Ding Dong Ding Dong"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(5, "Sound 5"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(6, "Sound 6"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(7, "Siren"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(8, "Buzzer"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(9, "Beep Beep"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(10, "Beep"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Same 1-3 volume table as parameter 1.
            new_zwave_settings_item = New ZwaveSettingItem("Chime sound volume level (secondary notification)", control_type_value.droplist, "Level", 4, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Low"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(2, "Medium"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(3, "High"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' 0 is silence, 1-254 are cycle counts and 255 never stops. The range lists all 256
            ' values.
            new_zwave_settings_item = New ZwaveSettingItem("Number of cycles chime will play (secondary notification) 0=silence 1-254=cylces 255=does not stop", control_type_value.droplist, "Cycles", 3, 1)
            new_zwave_settings_item.droplist_range_type = droplist_range_options.range
            new_zwave_settings_item.range_start = 0
            new_zwave_settings_item.range_end = 255
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' Parameter 9, flash off (0) or on (1), for the chime.
            new_zwave_settings_item = New ZwaveSettingItem("Flashing LED Ring for Chime (seconday notification)", control_type_value.droplist, "Mode", 9, 1)
            new_zwave_settings_item.control_type = control_type_value.droplist
            new_zwave_settings_item.droplist_range_type = droplist_range_options.options
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(0, "No Flash"))
            new_zwave_settings_item.options.Add(New KeyValuePair(Of Integer, String)(1, "Flash"))
            new_zwave_settings_device.ZwaveSettingItems.Add(new_zwave_settings_item)
            ' The SWITCH_BINARY child is named "Siren Enable".
            new_zwave_settings_device.default_child_names.Add(New KeyValuePair(Of Integer, String)(COMMANDCLASS.SWITCH_BINARY, "Siren Enable"))
            ' Last catalogue entry. Once this Add runs, the Try block has built the full table.
            zwave_settings_all.ZwaveSettingsDevices.Add(new_zwave_settings_device)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' These per-instance fields start fresh with each new page object. The constructor above
    ''' neither reads nor writes them.
    ''' </summary>
    Dim gLocLabel As String = ""
    Dim gLocLabel2 As String = ""
    Dim gLastConfigError As String = ""
    Dim gLastConfigMessage As String = ""
    ''' <summary>
    ''' Date.MinValue is the starting value for each new page object.
    ''' </summary>
    Dim Battery_Time As Date = Date.MinValue
    Dim HIDPre As String = ""

    ''' <summary>
    ''' This is filled only by the constructor above and starts empty for each page instance.
    ''' </summary>
    Friend zwave_settings_all As New ZwaveSettings

    ''' <summary>
    ''' It is created before the constructor body runs, so it exists when LoadParmWrites is called.
    ''' </summary>
    Friend ParmWritesAll As New ParmWritesList

    ''' <summary>
    ''' It is created before the constructor body runs, so it exists when LockLoadPinCodes is
    ''' called.
    ''' </summary>
    Friend LockPinCodesAll As New LockPinCodesList
    
End Class
End Namespace
