' Shared helpers for the plug-in: a registry of thread names keyed by OS thread id, timed waits,
' small conversions, a file-lock probe, a background factory reset and a scan that rebuilds
' missing plug-in devices from HomeSeer data. The factory reset is started by FactoryResetStart,
' which stores its thread in fr so FactoryResetProc can register itself by name. It then reports
' each step by appending to FactoryResetProgress. LookForOrphans walks the same HomeSeer device
' enumeration the reset uses, but it recreates devices instead of deleting them.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler

Namespace HSPI_ZWave
Partial Module Util
    Public colTrigs_Sync As SortedList
    Public colTrigs As SortedList
    Public colActs_Sync As SortedList
    Public colActs As SortedList
    Private fr As Thread

    ''line number
    Public Function Erl() As Integer
        Return 0
    End Function
    Public DBLock As New Object
    Friend HE2 As Scheduler.HSCompWebTable
    ''' <summary>
    ''' Maps an OS thread id to the name given at registration; TryAdd keeps the first name stored
    ''' for an id.
    ''' </summary>
    Private ManagedThreadMapper As New ConcurrentDictionary(Of Integer, String)
    Friend FactoryResetProgress As String = ""

    ''' <summary>
    ''' The id is taken from the calling thread, not from the thread argument, so this must be
    ''' called from inside the thread being registered; only its name is read from the argument.
    ''' </summary>
    Public Sub ManagedThreadAdd(ByRef thread As Thread)
        Try
            If thread Is Nothing Then Return

            Dim tid As Integer = AppDomain.GetCurrentThreadId

            Dim threadName As String = thread.Name
            If threadName Is Nothing OrElse threadName = "" Then threadName = "unknown"

            ManagedThreadMapper.TryAdd(tid, threadName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns "-" for ids never registered and "missing" if the lookup throws.
    ''' </summary>
    Public Function GetThreadNameByID(id As Integer) As String
        Try
            If ManagedThreadMapper.ContainsKey(id) Then
                Return ManagedThreadMapper(id)
            Else
                Return "-"
            End If
        Catch ex As Exception
            Return "missing"
        End Try
    End Function

    Private MyRandom As New Random(19960401)

    ''' <summary>
    ''' Waits below 1 ms return at once and 1 to 9 ms become 10 ms. Under 6000 ms the caller sleeps
    ''' directly, so 3 gives a 10 ms sleep. Longer waits, such as 7500 ms, run
    ''' WaitTaskClass.WaitPeriod on a helper thread that the caller joins, so the caller still
    ''' blocks for the whole period.
    ''' </summary>
    Friend Sub DoWait(ByVal WaitPeriodMS As Double)
        If WaitPeriodMS < 1 Then Exit Sub
        If WaitPeriodMS < 10 Then WaitPeriodMS = 10
        If WaitPeriodMS < 6000 Then
            Thread.Sleep(CInt(WaitPeriodMS))
        Else
            Dim t As New WaitTaskClass
            Dim t1 As New Thread(AddressOf t.WaitPeriod)
            ' PeriodMS must be set before Start so the helper thread reads the requested period.
            t.PeriodMS = WaitPeriodMS
            t1.Start()
            t1.Join()
        End If

    End Sub

    ''' <summary>
    ''' Joins the two bytes as decimal text and parses it, so (20, 7) gives 20.7 and (20, 75) gives
    ''' 20.75. The en-US culture keeps "." as the separator whatever the system culture is.
    ''' </summary>
    Friend Function BytesToSingle(ByVal bteWhole As Byte, ByVal bteDecimal As Byte) As Single
        Dim s1 As String = bteWhole.ToString & "." & bteDecimal.ToString
        Return Convert.ToSingle(s1, en_US)
    End Function

    ''' <summary>
    ''' Asks for exclusive read/write access; any failure counts as in use, including a missing file
    ''' or denied access. False is returned only when the open succeeded, and the stream is closed
    ''' again in Finally.
    ''' </summary>
    Friend Function IsFileInUse(filePath As String) As Boolean
        Dim fS As System.IO.FileStream = Nothing
        Try
            fS = New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
        Catch ex As Exception
            Return True
        Finally
            If Not fS Is Nothing Then
                fS.Close()
                fS.Dispose()
            End If
        End Try
        Return False
    End Function

    Friend Sub FactoryResetStart()
        fr = New Thread(AddressOf FactoryResetProc)
        fr.Start()
    End Sub

    ''' <summary>
    ''' Each step appends an HTML fragment with a &lt;br&gt; to FactoryResetProgress, and the
    ''' two-second pauses space out these updates. Every step swallows its own exceptions so the
    ''' reset always runs through to the disconnect.
    ''' </summary>
    Private Sub FactoryResetProc()
        ManagedThreadAdd(fr)

        FactoryResetProgress = "Reset Starting..."
        ' The save-item thread is stopped before the database files are deleted further down.
        Database_Utils.StopSaveItemThread()
        Dim nw As clsZWNetwork_V3dot0 = Nothing
        Dim nwArray() As clsZWNetwork_V3dot0 = Nothing
        Dim zw As ZWaveAPI = Nothing
        Dim ifs As clsZWDataManager.clsZWStuff = Nothing

        'remove all networks and stop zwapi
        If DM.Network_Count > 0 Then
            nwArray = DM.Network_Get_All
            If nwArray IsNot Nothing Then
                'need to try to clear out all the networks by erasing controllers

                'get the IFStuff one by one
                For Each nw In nwArray
                    If nw Is Nothing Then Continue For
                    'Get the ZWStuff object from it
                    ifs = Nothing
                    Try
                        ifs = DM.IFStuff_Get(nw.HomeID)
                    Catch ex As Exception
                        ifs = Nothing
                    End Try
                    If ifs IsNot Nothing Then
                        If ifs.gZWave IsNot Nothing Then
                            ' Each interface is erased and then shut down; a failure on one
                            ' interface skips only that interface.
                            For i = 0 To ifs.IFace_Count_MinusOne
                                zw = ifs.IFace_Get_ByIndex(i)
                                If zw Is Nothing Then Continue For

                                '' first thing is to try to clear the controller memory out
                                Try
                                    FactoryResetProgress &= "<br>Erasing controller " & zw.gFriendlyName & "..."
                                    zw.EraseController(False, True, False, Nothing)
                                    zw.ShutDown_ZWaveAPI()
                                Catch ex As Exception

                                End Try

                            Next
                        End If

                        Try
                            ' Final is called once per network, after all of that network's
                            ' interfaces have been handled.
                            ifs.gZWave.Final()
                        Catch ex As Exception
                        End Try

                    End If

                Next
            End If
        End If

        FactoryResetProgress &= "<br>Deleting INI file..."
        Thread.Sleep(2000)
        'delete the .INI file, the .DB file(s) then exit
        Try
            ' File.Delete does not throw when the file is absent, so a partly reset install still
            ' gets through these steps.
            System.IO.File.Delete(FixPath(gExePath & "\Config\Z-Wave.ini"))
        Catch ex As Exception
        End Try
        FactoryResetProgress &= "<br>Deleting database file..."
        Thread.Sleep(2000)
        Try
            System.IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave2.db"))
        Catch ex As Exception
        End Try
        Try
            System.IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave.db"))
        Catch ex As Exception
        End Try

        ' HomeSeer devices are removed only when the configuration page asked for it; matching is
        ' by the exact interface string "Z-Wave".
        If ConfigWebPage.reset_delete_devices Then
            FactoryResetProgress &= "<br>Deleting HomeSeer devices owned by Z-Wave..."
            Thread.Sleep(2000)
            Dim DE As Scheduler.Classes.clsDeviceEnumeration = Nothing
            Dim dv As Scheduler.Classes.DeviceClass = Nothing
            Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
            Dim ZWD As clsZWaveDevice = Nothing
            Try
                DE = hs.GetDeviceEnumerator
                If DE Is Nothing Then Exit Try
                Do While Not DE.Finished
                    dv = DE.GetNext
                    If dv Is Nothing Then Continue Do
                    If dv.Interface(Nothing) = "Z-Wave" Then
                        'delete the device 
                        hs.DeleteDevice(dv.Ref(Nothing))
                    End If
                Loop
            Catch ex As Exception
            End Try
        End If

        FactoryResetProgress &= "<br>Restarting plug-in, it will appear in the interfaces within 30 seconds, redirecting..."
        Thread.Sleep(2000)
        ' reset_complete is raised first, then ForceDisconnect three seconds later.
        ConfigWebPage.reset_complete = True
        Thread.Sleep(3000)
        ForceDisconnect = True
    End Sub

    '' look for any orphans created. should be creating entries in the Z-Wave device database for all Z-Wave devices created by HomeSeer
    Friend Sub LookForOrphans()
        If hs Is Nothing Then Exit Sub
        If hs.DeviceCount < 1 Then Exit Sub

        Dim DE As Scheduler.Classes.clsDeviceEnumeration = Nothing
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim PED As HomeSeerAPI.PlugExtraData.clsPlugExtraData = Nothing
        Dim dvRef As Integer
        Dim ZWD As clsZWaveDevice = Nothing
        Try
            ' An exception outside the per-device Try blocks ends the whole scan; it is logged
            ' once.
            DE = Globals.hs.GetDeviceEnumerator
            If DE Is Nothing Then Exit Sub
            Do While Not DE.Finished
                dv = DE.GetNext
                If dv Is Nothing Then Continue Do
                If dv.Interface(Nothing) = "Z-Wave" Then
                    'This device claims to be on the Z-Wave interface in HomeSeer. do we have that device in our data manager (w/o throwing an error)
                    dvRef = dv.Ref(Nothing)
                    ZWD = Nothing
                    Try
                        ZWD = DM.Device_Get(dvRef)
                    Catch ex As Exception
                        ZWD = Nothing
                    End Try

                    'if ZWD is nothing, then we need to create a stub device.
                    If ZWD Is Nothing Then
                        'get the PED data
                        PED = dv.PlugExtraData_Get(Nothing)
                        If PED IsNot Nothing AndAlso PED.NamedCount > 2 Then
                            LogWarning("HomeSeer device " & hs.DeviceName(dvRef) & " indicates it is owned by this plug-in but no device exists in this plug-in to match it - attempting to create it from the HomeSeer device information.")

                            Try

                                If CreateZWDeviceFromHSInfo(dv) = True Then
                                    LogInfo("Creation of Z-Wave plug-in object from HomeSeer data was successful.")
                                Else
                                    LogWarning("Creation of Z-Wave plug-in object from HomeSeer data was UNSUCCESSFUL.")
                                End If
                            Catch ex As Exception
                                LogError("Creation of Z-Wave plug-in object from HomeSeer data was UNSUCCESSFUL.")
                            End Try
                        End If
                    End If

                End If
            Loop
        Catch ex As Exception
            LogError("Orphan handling exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed culture used by BytesToSingle so number parsing does not depend on the machine's
    ''' regional settings.
    ''' </summary>
    Friend ReadOnly en_US As New System.Globalization.CultureInfo("en-US")
    Friend CRYPTO_PW As String = "CRYPTO_PASSWORD_PLACEHOLDER"

    Friend s1 As String = "h"
    Friend s2 As String = "5"
    Friend s3 As String = "9"
    Friend s4 As String = "3"
    Friend s5 As String = "8"
    Friend s6 As String = "5"
    Friend s7 As String = "7"
    Friend s8 As String = "4"
    Friend s9 As String = "6"

#Region "ui sync"

    Private _UI_Sync_Table() As Byte = New Byte() {0}
    Private _UI_Sync_Row() As Byte = New Byte() {0}
    Private _UI_Sync_Column() As Byte = New Byte() {0}

#End Region


End Module
End Namespace
