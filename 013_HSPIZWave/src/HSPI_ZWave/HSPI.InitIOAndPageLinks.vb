' Starts the Z-Wave plug-in inside the HomeSeer host and registers its web pages and menu links.
' InitIO runs the startup in a fixed order: INI settings, interface settings, resource text,
' folders and the configuration database, page objects, the config and management links, event
' callbacks, and the action and trigger lists. It then hands interface start-up and AV command
' loading to thread-pool workers and returns. A failing stage usually sets bShutDown and returns a
' non-empty message, while an empty string means success. PageLinksAreRegistered and
' UiPageLinksAreRegistered are shared by the register and unregister functions, so each link set
' is added once until UnRegisterPageLinks clears both flags.
#Region "Imports"
Imports System.Threading
Imports System.Text
Imports HSCF
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports System.IO.Ports
Imports System.Web.Script.Serialization
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.IO
#End Region

Namespace HSPI_ZWave

Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeerAPI.IPlugInAPI

#Region "Plugin Vars and Declarations"

#Region "Pages"
#End Region

#End Region

#Region "Required API Properties"

    ''' <summary>
    ''' Sets a public property on this plug-in by name through reflection, so proc must match a
    ''' property name on the runtime type. A name that doesn't exist is logged and ignored.
    ''' Exceptions thrown by the setter are also caught and logged, such as a value of the wrong
    ''' type, so the caller never sees a failure.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements IPlugInAPI.PluginPropertySet
        Try
            Dim myT As System.Type = Me.GetType
            Dim myP As System.Reflection.PropertyInfo
            ' With no binding flags, GetProperty finds only public properties, so a private or
            ' friend property with that name counts as missing.
            myP = myT.GetProperty(proc)

            If myP Is Nothing Then
                Util.LogError("Property " & proc & " does not exist in this plugin.", Nothing, "")
                Return
            End If

            myP.SetValue(Me, value, Nothing)
        Catch ex As Exception
            Util.LogError("Error in PluginPropertySet: " & ex.Message, Nothing, "")
        End Try
    End Sub


    ''' <summary>
    ''' Both multiple-instance queries return False, which is why InstanceFriendlyName can return an
    ''' empty string.
    ''' </summary>
    Public Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        Return ""
    End Function

    Public ReadOnly Property Name As String Implements IPlugInAPI.Name
        Get
            Return "Z-Wave"
        End Get
    End Property

    Public Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function

    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return 1         'the basic Z-Wave plugin is a free plugin
    End Function

    Public ReadOnly Property HSCOMPort() As Boolean Implements IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Convert.ToBoolean throws on any text other than True or False, so a hand-edited INI value
    ''' aborts startup through the catch in InitIO. The defaults apply only when a key is absent.
    ''' </summary>
    Private Sub GetSettings()
        bUseLocation2 = Convert.ToBoolean(hs.GetINISetting("Settings", "bUseLocation2", "True", "").Trim())
        bLocationFirst = Convert.ToBoolean(hs.GetINISetting("Settings", "bLocationFirst", "False", "").Trim())
        gGlobalTempScaleF = Convert.ToBoolean(hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "").Trim())
    End Sub

    ''' <summary>
    ''' Returns an empty string on success and an error message otherwise. The port argument is not
    ''' read here. Interfaces are started later on a worker thread, so success means only that the
    ''' plug-in is registered and its database is loaded.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO
        Try
            gProgStartTime = DateTime.Now

            hs.WriteLog(Name, "InitIO called, plug-in version " & PluginVersion & " is being initialized...")
            If gDebugLog = True Then LogDebug("InitIO called, version is " & PluginVersion(), Nothing, "")

            ' Exactly one of IsLinux and IsWindows ends up True, and any host OS type other than
            ' Linux counts as Windows.
            If hs.GetOSType = HomeSeerAPI.eOSType.Linux Then
                IsLinux = True
                IsWindows = False
                Console.WriteLine("Z-Wave Plugin: OS Type is Linux")
            Else
                IsLinux = False
                IsWindows = True
                Console.WriteLine("Z-Wave Plugin: OS Type is Windows")
            End If

            ' A settings failure stops startup before the interface settings or the database are
            ' touched.
            Try
                GetSettings()
            Catch ex As Exception
                bShutDown = True
                Return "General error setting up simple stuff InitIO: " + ex.Message
            End Try

            Dim TempSettings As Interface_INI_Data = Nothing
            Dim TempZN As clsZWNetwork_V3dot0 = Nothing
            Dim Api4 As ZWaveAPI = Nothing

            Try
                RestoreInterfaceSettings()
            Catch ex As Exception
                bShutDown = True
                Return "General error restoring interface settings and options in InitIO: " + ex.Message
            End Try

            If gDebugLog = True Then
                LogWarning("=============================================================================================================================================", Nothing, "")
                LogWarning("Debug Logging is ENABLED - Monitor your file system as debug logs in the HomeSeer '\Debug Logs' directory can consume a lot of storage space!", Nothing, "")
                LogWarning("=============================================================================================================================================", Nothing, "")
            End If

            ' If building RM from the current UI culture fails, the error is logged and startup
            ' continues.
            Try
                Dim C As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentUICulture
                Try
                    RM = New HSResCode(C)
                Catch ex As Exception
                    LogError("Error starting Resource Manager - messages may not display properly: " & ex.Message, Nothing, "")
                End Try
            Catch ex As Exception
            End Try

            ' Exceptions from these two steps are swallowed and startup continues.
            Try
                CRYPTO_PW = DecodeHex2(CRYPTO_PW, en_US)
                HE2 = New HSCompWebTable()
            Catch ex As Exception
            End Try

            Try
                ' Each folder is created only if it is missing. Directory.CreateDirectory also
                ' creates missing parents, so Data\Z-Wave would succeed even without the Data step
                ' before it.
                If IO.Directory.Exists(FixPath(gExePath & "\Logs")) = False Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
                If IO.Directory.Exists(FixPath(gExePath & "\Config")) = False Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Config"))
                If IO.Directory.Exists(FixPath(gExePath & "\Data")) = False Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Data"))
                If IO.Directory.Exists(FixPath(gExePath & "\Data\Z-Wave")) = False Then IO.Directory.CreateDirectory(FixPath(gExePath & "\Data\Z-Wave"))

                ' The database object is created once, and a repeated InitIO call reuses the
                ' existing instance.
                If HSDB Is Nothing Then
                    HSDB = New ZWDatabase()
                End If

                ' The INI value may hold a full path, but only its file name is kept and re-rooted
                ' under Data\Z-Wave. For example, C:\old\Net.db becomes
                ' gExePath\Data\Z-Wave\Net.db.
                gConfigFilename = GetINISetting("Settings", "gConfigFilename2", FixPath(gExePath & "\Data\Z-Wave\Z-Wave2.db")).Trim()

                gConfigFilename = FixPath(gExePath & "\Data\Z-Wave\" & IO.Path.GetFileName(gConfigFilename))

                ' If the configured file is missing, a file of the older name Z-Wave.db in the
                ' same folder is copied in its place. The Replace changes the path only when the
                ' name contains Z-Wave2.db. For any other name tOldFName equals the missing file,
                ' so nothing is copied.
                If (Not IO.File.Exists(gConfigFilename)) Then
                    Dim tOldFName As String = gConfigFilename.Replace("Z-Wave2.db", "Z-Wave.db")
                    If (IO.File.Exists(tOldFName)) Then
                        IO.File.Copy(tOldFName, gConfigFilename)
                    End If
                End If

                ' The target file is handed to HSDB before loading or creating, so both branches
                ' below work on the same file.
                HSDB.SetDB(gConfigFilename)

                ' An existing file is loaded, and a missing one is created empty. Either failure
                ' returns at once, before the save thread and the pages are set up.
                If IO.File.Exists(gConfigFilename) Then
                    If LoadConfig(gConfigFilename) = False Then
                        LogError("The Z-Wave configuration database encountered an error loading data from " & gConfigFilename, Nothing, "")
                        Return "Error, the Z-Wave configuration database failed to be loaded from " & gConfigFilename
                    End If
                Else
                    LogWarning("Z-Wave database file does not exist, so a new database is being created in " & gConfigFilename, Nothing, "")
                    If Check_And_Create_DB(gConfigFilename) = False Then
                        LogError("An attempt to create a database failed - the plug-in cannot continue.  File=" & gConfigFilename, Nothing, "")
                        Return "Error, database could not be created."
                    End If
                End If

                ' The save-item thread is started only once a database is loaded or created.
                SaveItemThreadInit()

            Catch ex As Exception
                bShutDown = True
                Return "General error setting up environment in InitIO: " + ex.Message + ex.StackTrace
            End Try

            Try
                ' The name given to each page object is the same string registered with hs and
                ' used as the link value in the registration functions.
                ConfigPage = New ConfigWebPage("ZWaveConfig")
                hs.RegisterPage("ZWaveConfig", Name, "")
            Catch ex As Exception
                bShutDown = True
                Return "Error registering web pages with the HomeSeer server: " + ex.Message + "->" + ex.StackTrace
            End Try

            Try
                ControllerPage = New ControllersWebPage("ZWaveControllers")
                hs.RegisterPage("ZWaveControllers", Name, "")

                ZWhoPage = New ZWhoWebPage("ZWaveWho")
                hs.RegisterPage("ZWaveWho", Name, "")

                ScenesPage = New ScenesWebPage("ZWaveScenes")
                hs.RegisterPage("ZWaveScenes", Name, "")

                LockPage = New LockPinCodesPage("ZWaveLocks")
                hs.RegisterPage("ZWaveLocks", Name, "")
            Catch ex As Exception
                bShutDown = True
                Return "Error registering web pages with the HomeSeer server: " + ex.Message + "->" + ex.StackTrace
            End Try

            Try
                ' These two page objects are created but not registered with hs here.
                AssPage = New WebCode_Associations("ZWaveAssoc")
                SettingsPage = New WebCode_Settings("ZWaveNodeSettings")
            Catch ex As Exception
                bShutDown = True
                Return "Error creating web utility pages with the HomeSeer server: " + ex.Message
            End Try

            Dim wpd As New HomeSeerAPI.WebPageDesc()

            Try
                wpd = New HomeSeerAPI.WebPageDesc()
                wpd.plugInName = Name
                wpd.link = "ZWaveConfig"
                wpd.linktext = "Z-Wave Plug-In Config"
                wpd.page_title = "Z-Wave Plug-In Configuration"
                ' The configuration link is registered on its own, apart from the management links
                ' in RegisterPageLinks.
                callback.RegisterConfigLink(wpd)
            Catch ex As Exception
                bShutDown = True
                Return "Error registering configuration web page."
            End Try

            ' RegisterPageLinks returns an empty string both on success and when the links are
            ' already registered, so only a real failure stops startup.
            Dim tErrMsg As String = RegisterPageLinks()
            If String.IsNullOrWhiteSpace(tErrMsg) = False Then
                bShutDown = True
                Return tErrMsg
            End If

            Try
                ' Subscribes this plug-in to two host event types, given as raw numeric values
                ' cast to HSEvent. A failure here returns an error without setting bShutDown.
                callback.RegisterEventCB(CType(32, Enums.HSEvent), Name, InstanceFriendlyName())
                callback.RegisterEventCB(CType(8192, Enums.HSEvent), Name, InstanceFriendlyName())
            Catch ex As Exception
                Return "Error registering configuration change callback with HomeSeer."
            End Try

            Try
                ' The action list is started before the trigger list. A failure in either stops
                ' startup.
                UpdateActionsList_Start()
            Catch ex As Exception
                bShutDown = True
                Return "Error (AL) on InitIO: " & ex.Message
            End Try

            Try
                UpdateTriggerList_Start()
            Catch ex As Exception
                bShutDown = True
                Return "Error (TL) on InitIO: " & ex.Message
            End Try

            ' QueueUserWorkItem passes Me as state, but both subs take no parameter, so Visual
            ' Basic's relaxed delegate conversion drops it. InitIO returns while these workers may
            ' still be running. gProgStartDone marks when interface start-up has finished.
            ThreadPool.QueueUserWorkItem(AddressOf InitIO_InitInterfaces, Me)

            ThreadPool.QueueUserWorkItem(AddressOf InitIO_LoadSimpleAVCommands, Me)

            ' bShutDown is cleared only when every stage above has passed.
            bShutDown = False

            Return ""
        Catch ex As Exception
            bShutDown = True
            Return "General error in InitIO: " + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Registers the management links and the help link once. The flag is set only after all of
    ''' them succeed. After an exception it stays False, so a later call repeats the whole set from
    ''' the first link.
    ''' </summary>
    Private Function RegisterPageLinks() As String

        If PageLinksAreRegistered = True Then Return ""

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()

            wpd.plugInName = Name
            wpd.link = "ZWaveControllers"
            wpd.linktext = "Controller Management"
            wpd.page_title = "Z-Wave Controller Management"
            callback.RegisterLink(wpd)

            ' A fresh descriptor is built for each link rather than reusing the previous object.
            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = Name
            wpd.link = "ZWaveScenes"
            wpd.linktext = "Scene Management"
            wpd.page_title = "Z-Wave Scene Management"
            callback.RegisterLink(wpd)

            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = Name
            wpd.link = "ZWaveLocks"
            wpd.linktext = "Lock Management"
            wpd.page_title = "Z-Wave Lock Management"
            callback.RegisterLink(wpd)

            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = Name
            wpd.link = "ZWaveWho"
            wpd.linktext = "Node Information"
            wpd.page_title = "Z-Wave 'Who Am I' Node Information"
            callback.RegisterLink(wpd)

            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = Name
            wpd.link = "help"
            wpd.linktext = "Help"
            wpd.page_title = "Help"
            callback.RegisterLink(wpd)

            ' This last descriptor goes to hs.RegisterHelpLink rather than callback.RegisterLink.
            wpd = New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = Name
            wpd.link = "https://help.plugin-docs.example/help/Z-Wave/static/"
            wpd.linktext = "Help-Documentation"
            wpd.page_title = "Z-Wave Help"

            hs.RegisterHelpLink(wpd)

        Catch ex As Exception
            Return "Error registering management web pages."
        End Try

        PageLinksAreRegistered = True

        Return ""

    End Function

    ''' <summary>
    ''' Removes every link the host holds under this plug-in's Name. If the call fails, both flags
    ''' keep their values and the error text is returned. On success both flags are cleared, so
    ''' RegisterPageLinks and AddUiPageLinks will register their links again.
    ''' </summary>
    Private Function UnRegisterPageLinks() As String

        Try
            callback.UnRegisterAllLinks(Name)
        Catch ex As Exception
            Console.WriteLine($"Error while unregistering pages - {ex.Message}")
            Return $"Error while unregistering pages - {ex.Message}"
        End Try

        PageLinksAreRegistered = False
        UiPageLinksAreRegistered = False

        Return ""

    End Function

    ''' <summary>
    ''' The flag is set before any registration is tried. After a failure, later calls return an
    ''' empty string without retrying, until UnRegisterPageLinks clears the flag. Each block returns
    ''' on its first exception, so the pages after a failed one are not registered.
    ''' </summary>
    Private Function AddUiPageLinks() As String
        If UiPageLinksAreRegistered = True Then Return ""
        UiPageLinksAreRegistered = True

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            ' The literal "Z-Wave" here matches the value returned by Name, so
            ' UnRegisterAllLinks(Name) also removes these links.
            wpd.plugInName = "Z-Wave"
            wpd.link = "add-device.html"
            wpd.linktext = "Add Device"
            wpd.page_title = "Add Device"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 4
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Add Device page - {ex.Message}"
        End Try

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "remove-device.html"
            wpd.linktext = "Remove Device"
            wpd.page_title = "Remove Device"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Remove Device page - {ex.Message}"
        End Try


        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "add-interface.html"
            wpd.linktext = "Add Interface"
            wpd.page_title = "Add Interface"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Add Interface page - {ex.Message}"
        End Try

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "manage-interfaces.html"
            wpd.linktext = "Manage Interfaces"
            wpd.page_title = "Manage Interfaces"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Manage Interfaces page - {ex.Message}"
        End Try

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "device-diag.html"
            wpd.linktext = "Device Diagnostics"
            wpd.page_title = "Device Diagnostics"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Device Diagnostics page - {ex.Message}"
        End Try

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "update-device-firmware.html"
            wpd.linktext = "Update Firmware"
            wpd.page_title = "Update Firmware"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Update Device Firmware page - {ex.Message}"
        End Try

        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "adv-controller-functions.html"
            wpd.linktext = "Advanced Functions"
            wpd.page_title = "Advanced Functions"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = False
            wpd.JUIPageType = 1
            callback.RegisterLink(wpd)
        Catch ex As Exception
            Return $"Error while registering Advanced Controller page - {ex.Message}"
        End Try

        ' The last entry is the only one with IsJUI True, and its link is the same as its
        ' PluginID.
        Try
            Dim wpd As New HomeSeerAPI.WebPageDesc()
            wpd.plugInName = "Z-Wave"
            wpd.link = "z-wave-gui"
            wpd.linktext = "Settings"
            wpd.page_title = "Settings"
            wpd.PluginID = "z-wave-gui"
            wpd.IsJUI = True
            wpd.JUIPageType = 0
            callback.RegisterLink(wpd)

        Catch ex As Exception
            Return $"Error while registering UI Settings page - {ex.Message}"
        End Try

        Return ""

    End Function

#Region "Background Load Processes"

    ''' <summary>
    ''' Runs on a thread-pool worker. A False result is logged as a warning and an exception as an
    ''' error. Neither changes bShutDown or the startup result.
    ''' </summary>
    Private Sub InitIO_LoadSimpleAVCommands()

        Dim Res As Boolean = False

        Try
            Res = ZWave_Utils.Process_SimpleAVCommands

            If Res = False Then
                LogWarning("The Simple AV Commands failed to load (Only affects Z-Wave infrared devices).", Nothing, "")
            End If
        Catch ex As Exception
            LogError("The Simple AV Commands encountered an exception upon loading (Only affects Z-Wave infrared devices): " + ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Retries interface start-up until a pass returns no failures or AbortInterfaceRetry is set.
    ''' Only the success path reaches the orphan scan and sets gProgStartDone. An exception from
    ''' InitInterfaces sets bShutDown and ends the worker.
    ''' </summary>
    Private Sub InitIO_InitInterfaces()
        Dim ErrList As List(Of Util.InterfaceInitFailure)

        ' loop until all interfaces are started or abort flag is set true
        Do
            Try
                ErrList = Util.InitInterfaces(True)  ' init all interfaces, true means on startup, read interface info objects from registry
            Catch ex As Exception
                bShutDown = True
                Return
            End Try

            ' A Nothing or empty list ends the loop. A list that holds only entries with no ISet
            ' still counts as a failed pass, so the loop sleeps and tries again.
            If ErrList Is Nothing = False AndAlso ErrList.Count > 0 Then
                For Each errItem In ErrList
                    If errItem.ISet Is Nothing Then
                        ' ok, the interface settings are not on the list -- most likely an offline node -- not an error
                    Else
                        ' not ok, report error
                        Try
                            LogWarning("Z-Wave Interface " & errItem.ISet.FriendlyName & " (Node " & errItem.ISet.Node.ToString() & ") on Network " & HomeIDRawToString(errItem.ISet.HomeIDRaw) & " FAILED initialization with the message: " & errItem.Result & ", will keep trying.", Nothing, "")
                        Catch ex As Exception
                            ' never really FAIL a primary function due to an error generating error messages (they could be caused by something misconfigured)
                        End Try
                    End If
                Next
            Else				'List is nothing or empty - all interfaces loaded successfully
                Exit Do
            End If

            ' The abort flag is checked only after a failed pass and is reset to False. This way a
            ' stale request can't stop a later start-up worker.
            If AbortInterfaceRetry Then
                AbortInterfaceRetry = False
                ' exit, done with calling thread, did not load all interfaces successfully
                Return
            End If

            ' clear list for next loop
            ErrList.Clear()
            Thread.Sleep(4000)		'Sleep 4 seconds, then try to initialize again, etc.

        Loop

        ' A one-second pause comes before the orphan scan. Errors from LookForOrphans are ignored
        ' so that startup still completes.
        DoWait(1000)

        Try
            'this will find any parent devices with no child:   RE:  HUE lights
            LookForOrphans()
        Catch ex As Exception
        End Try

        LogInfo("*******************************************************************************", Nothing, "")
        LogInfo("   STARTUP COMPLETE: All configured interfaces were successfully initialized.", Nothing, "")
        LogInfo("*******************************************************************************", Nothing, "")

        ' This is reached only after every interface has started. An abort or an exception returns
        ' earlier and leaves the flag unchanged.
        gProgStartDone = True

    End Sub

#End Region

    ''' <summary>
    ''' Returns the HTML for a spinner, or an empty string when Spinning is False. The spinner
    ''' always has the id "spinner" and the same fixed height and position.
    ''' </summary>
    Private Function Spinner(ByVal Spinning As Boolean) As String
        Dim m_Sb As New StringBuilder()
        Dim m_Spin As Scheduler.clsJQuery.jqDynSpinner = Nothing

        If Spinning Then
            m_Spin = New clsJQuery.jqDynSpinner("spinner")
        Else
            Return ""
        End If
        m_Spin.style = "height:40px"
        m_Spin.top = 8
        m_Spin.left = 450
        m_Sb.Append(m_Spin.Build)

        Return m_Sb.ToString
    End Function

End Class

End Namespace
