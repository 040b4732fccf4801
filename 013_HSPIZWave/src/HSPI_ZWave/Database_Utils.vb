' Saves the plug-in's Z-Wave networks, devices and scenes to a SQLite configuration database and
' loads them back. Callers queue single saves and deletes with DoDBConfigItem. A background thread
' running SaveItemThreadProc drains DataBaseQ: single items go to DoDBConfigSaveReal or to HSDB
' delete calls, and full saves go to SaveConfigDBReal, which is spaced at least 29 seconds after
' the previous save. LoadConfig resolves the file, checks its version, restores from a rotating
' Backup folder when the version can't be read, and rebuilds the in-memory objects.
' Reload_Database stops the worker, backs up the file, deletes it and recreates it; the Convert_*
' functions map live objects to and from storage objects.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports Scheduler
Imports Zensys.ZWave

Namespace HSPI_ZWave
Module Database_Utils
    ''' <summary>
    ''' Custom format used by DBDateQ: a four-digit year, month and day joined by hyphens, then
    ''' 24-hour hours, minutes and seconds. The ':' in a custom format is the current culture's time
    ''' separator, so the output can vary by culture unless a culture is passed.
    ''' </summary>
    Friend Const DFMT As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Custom format for the seven-digit fraction of a second, which is the tick part within one
    ''' second. The leading '%' makes .NET read the string as a custom pattern and not as a standard
    ''' format specifier.
    ''' </summary>
    Friend Const FFMT As String = "%fffffff"
    ''' <summary>
    ''' Invariant culture kept in one shared field, so code that formats or parses numbers and dates
    ''' can do so the same way on every machine locale.
    ''' </summary>
    Friend P As CultureInfo = CultureInfo.InvariantCulture

    'simple class to prevent queued items from being dropped or lost
    Friend DataBaseQ As New ConcurrentQueue(Of SaveDBItem)
    <Serializable()>
    Friend Class SaveDBItem
        ''' <summary>
        ''' Selects the branch SaveItemThreadProc runs for this item: a full save, a single network,
        ''' device or scene save, or a delete.
        ''' </summary>
        Public DoWhat As Util.DBDoWhat
        ''' <summary>
        ''' Payload for the operation: a network, device or scene object for saves, and the value
        ''' handed to HSDB.DeleteZWScene or DeleteZWNetwork for deletes. DoDBConfigSaveReal casts it
        ''' by DoWhat, so a mismatched type raises an exception in the worker, which logs it and
        ''' moves to the next item.
        ''' </summary>
        Public SaveThis As Object
        ''' <summary>
        ''' Device reference number. Only the DeleteZWDevice branch reads it; DoDBConfigItem
        ''' defaults it to 0.
        ''' </summary>
        Public [ref] As Integer
        Public CancelIgnore As Boolean = False
    End Class
    ''' <summary>
    ''' Wake-up signal for the worker. DoDBConfigItem and the worker create it lazily.
    ''' DoDBConfigItem and Reload_Database Set it. The worker Resets it before each idle wait of up
    ''' to 10 seconds, so an enqueue during that wait ends the wait at once.
    ''' </summary>
    Private SaveItemThread_MRE As ManualResetEvent = Nothing
    ''' <summary>
    ''' Raised by Reload_Database to make the worker leave its loop, and cleared again once the
    ''' worker has ended or when the caller is the worker itself.
    ''' </summary>
    Private bStopSaveItemThread As Boolean = False
    Friend SaveItemThread As Thread
    ''' <summary>
    ''' SaveConfigDBReal returns early while this is False, so nothing is written before a load has
    ''' finished. LoadConfig clears it at the start of each pass and sets it at the end; a clean
    ''' full save and Reload_Database(True) also set it.
    ''' </summary>
    Friend DBLoaded As Boolean = False
    ''' <summary>
    ''' Re-entry guard for SaveConfigDBReal. While it is True, a second full save returns True at
    ''' once without writing.
    ''' </summary>
    Friend gInConfigSave As Boolean = False
    ''' <summary>
    ''' Time the last save began. SaveConfigDBReal and DoDBConfigSaveReal both set it, and the
    ''' worker's 29-second spacing for pending full saves is measured from it.
    ''' </summary>
    Friend gLastSaveConfigTime As DateTime = Nothing

    ''' <summary>
    ''' Starts the worker when no thread exists or the previous one has ended, for example after an
    ''' unhandled exception. A live thread is left as it is, so DoDBConfigItem can call this after
    ''' every enqueue.
    ''' </summary>
    Public Sub SaveItemThreadInit()
        Dim NeedInit As Boolean = False
        If DataBaseQ Is Nothing Then
            DataBaseQ = New ConcurrentQueue(Of SaveDBItem)
        End If
        If SaveItemThread Is Nothing Then
            NeedInit = True
        Else
            If SaveItemThread.IsAlive = False Then
                NeedInit = True
            End If
        End If
        If NeedInit Then
            SaveItemThread = New Thread(AddressOf SaveItemThreadProc)
            SaveItemThread.Name = "(ZWaveSaveItem)_" & Util.GTS
            SaveItemThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Gives queued work up to about five minutes to finish at shutdown, checking every 100 ms and
    ''' warning about every 20 seconds, then aborts the worker. It returns without touching the
    ''' thread if the thread is missing or dead, or if the queue is already empty.
    ''' </summary>
    Public Sub StopSaveItemThread()
        Dim bWarned As Boolean = False
        Dim sw As Stopwatch
        If SaveItemThread Is Nothing Then Exit Sub
        If SaveItemThread.IsAlive = False Then Exit Sub
        If DataBaseQ Is Nothing Then Exit Sub
        If DataBaseQ.Count = 0 Then Exit Sub
        sw = New Stopwatch()
        sw.Start()
        While (1)
            Util.DoWait(100)
            ' The floor of the elapsed seconds is a multiple of 20 during seconds 0, 20, 40 and so
            ' on. Several 100 ms ticks fall in that second, so bWarned allows one warning per
            ' window and is cleared once the second passes. Example: 20.1 s warns, 20.2 s is
            ' silent, 21.0 s resets, 40.1 s warns again.
            If Math.Floor(sw.Elapsed.TotalSeconds) Mod 20 = 0 Then
                If bWarned = False Then
                    Util.LogWarning("Shutdown: Database 'Save Items' is still processing - " & DataBaseQ.Count.ToString & " items to go.")
                    bWarned = True
                End If
            Else
                bWarned = False
            End If
            If DataBaseQ.Count = 0 Then Exit While
            ' About 299 seconds matches the five-minute limit named in the log message.
            If sw.Elapsed.TotalSeconds > 299 Then Exit While
        End While
        sw.Stop()
        If DataBaseQ.Count > 0 Then Util.LogWarning("Database activity is incomplete after 5 minutes - terminating thread.")
        If SaveItemThread IsNot Nothing Then
            Try
                ' Abort raises ThreadAbortException inside SaveItemThreadProc, whose catch for
                ' that type logs nothing. The reference is then dropped so that SaveItemThreadInit
                ' builds a new thread next time.
                SaveItemThread.Abort()
                SaveItemThread = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Number of queued items still waiting, or 0 when the queue doesn't exist.
    ''' </summary>
    Friend Function SaveIndividualItemCount() As Integer
        If DataBaseQ Is Nothing Then Return 0
        If DataBaseQ.Count < 1 Then
            Return 0
        Else
            Return DataBaseQ.Count
        End If
    End Function

    ' This item should ONLY do individual database functions that are not multiple (DoWhat on SaveDBItem is not
    ' "SaveEverything", not a Save of an entire group, nor a delete or modification of a group item.
    Public Sub SaveItemThreadProc()
        ' Background worker that drains DataBaseQ. It runs while HSDB is set; Reload_Database
        ' raises bStopSaveItemThread and sets the event, which ends the loop. Besides queued items, it runs a
        ' pending full save (gSaveConfigPending) once the 29-second spacing allows.
        Dim QItem As SaveDBItem = Nothing
        ' Holds each item taken off the queue while a pending full save purges entries that the
        ' full save will cover.
        Dim DummyItem As SaveDBItem = Nothing
        Dim swLastSaveConfig As New Stopwatch
        Dim dvDev As clsZWaveDevice = Nothing
        Dim sFile As String = ""

        Util.ManagedThreadAdd(SaveItemThread)

        Try
            ' The loop runs only while HSDB exists and no stop has been requested. Reload_Database
            ' sets HSDB to Nothing only after this thread has ended, so in practice the flag is
            ' what ends the loop.
            While Not HSDB Is Nothing AndAlso Not bStopSaveItemThread
                ' The event is created here as well as in DoDBConfigItem, so the Reset and WaitOne
                ' below never act on Nothing, whichever side runs first.
                If SaveItemThread_MRE Is Nothing Then SaveItemThread_MRE = New ManualResetEvent(False)

                ' A DateTime compared with Nothing is its default value. Moving it back one hour
                ' makes the 29-second check below pass at once, so the first pending full save
                ' isn't delayed.
                If gLastSaveConfigTime = Nothing Then
                    gLastSaveConfigTime = DateTime.Now.Subtract(New TimeSpan(1, 0, 0))
                End If

                If gSaveConfigPending Then
                    ' A pending full save waits until more than 29 seconds have passed since the
                    ' last save began. Example: a save that started at t=0 s blocks a request seen
                    ' at t=25 s, and the next idle wake-up after t=29 s runs it.
                    If DateTime.Now.Subtract(gLastSaveConfigTime).TotalSeconds > 29 Then
                        ' The flag is cleared before the save, so a request raised while the save
                        ' is running stays pending for a later pass.
                        gSaveConfigPending = False

                        'remove the to-be-deleted items from the queue
                        If DataBaseQ.Count > 0 Then
                            ' Single device and scene saves and queued full saves are dropped,
                            ' because the full save below writes all of them. Network saves and
                            ' deletes are kept in their original order in HoldQ and put back at
                            ' the tail. Items that other threads enqueue during this purge end up
                            ' ahead of them.
                            Dim HoldQ As New Queue
                            While DataBaseQ.TryDequeue(DummyItem)
                                If DummyItem Is Nothing Then
                                ElseIf DummyItem.DoWhat = Util.DBDoWhat.SaveEverything Or DummyItem.DoWhat = Util.DBDoWhat.SaveZWScene Or DummyItem.DoWhat = Util.DBDoWhat.SaveZWDevice Then
                                Else
                                    HoldQ.Enqueue(DummyItem)
                                End If
                                ' Stops as soon as the queue looks empty, so the purge can't keep
                                ' dequeuing items that other threads add while it runs.
                                If DataBaseQ.Count < 1 Then Exit While
                            End While
                            If HoldQ.Count > 0 Then
                                While HoldQ.Count > 0
                                    DummyItem = HoldQ.Dequeue
                                    DataBaseQ.Enqueue(DummyItem)
                                End While
                            End If
                        End If

                        SaveConfigDBReal(Util.DBDoWhat.SaveEverything)
                    End If
                End If

                'PLEASE NOTE: skipped SaveEverything items are ignored and not expected to return.
                While DataBaseQ.Count > 0
                    Try
                        ' TryDequeue can fail if the queue emptied between the Count check and
                        ' this call; the loop then checks Count again.
                        If Not DataBaseQ.TryDequeue(QItem) Then Continue While
                        If QItem Is Nothing Then Continue While
                        If MyHSPI.bShutDown = False Then
                            ' In normal running every item type is handled. A failed HSDB delete
                            ' is only logged; the item is not retried.
                            Select Case QItem.DoWhat
                                Case Util.DBDoWhat.SaveEverything
                                    SaveConfigDBReal(Util.DBDoWhat.SaveEverything)
                                Case Util.DBDoWhat.SaveZWScene, Util.DBDoWhat.SaveZWNetwork, Util.DBDoWhat.SaveZWDevice
                                    ' Single network, device and scene saves go through
                                    ' DoDBConfigSaveReal, which writes just the object in
                                    ' SaveThis.
                                    DoDBConfigSaveReal(QItem.DoWhat, QItem.SaveThis)
                                Case Util.DBDoWhat.DeleteZWScene
                                    If HSDB.DeleteZWScene(QItem.SaveThis) = False Then
                                        If Not QItem.SaveThis Is Nothing Then
                                            Util.LogError("Deleting Z-Wave scene with name: " & QItem.SaveThis.ToString)
                                        Else
                                            Util.LogError("Deleting Z-Wave scene with missing name information.")
                                        End If
                                    End If
                                Case Util.DBDoWhat.DeleteZWNetwork
                                    If Not HSDB.DeleteZWNetwork(QItem.SaveThis) Then Util.LogError("Removing Z-Wave Network from the Database failed.")
                                Case Util.DBDoWhat.DeleteZWDevice
                                    ' Device deletes use the ref field, not SaveThis, so
                                    ' DoDBConfigItem must be given the device reference for this
                                    ' operation.
                                    If Not HSDB.DeleteZWDevice(QItem.ref) Then Util.LogError("Deleting Z-Wave Device for device with reference ID " & QItem.ref.ToString & " Failed.")
                            End Select
                        Else
                            'We are in shutdown, so after completing earlier queued tasks we only handle one save everything
                            If QItem.DoWhat = Util.DBDoWhat.SaveEverything Then SaveConfigDBReal(Util.DBDoWhat.SaveEverything)
                            Exit While
                        End If
                    Catch ex As Exception
                        ' this is an example of 'trap-and-recover' that should be used in crucial processing parts of the driver.
                        Util.LogError("Database item exception, operation = " & QItem.DoWhat.ToString & ": " & ex.Message)
                    End Try
                End While

                If DataBaseQ.Count > 0 Then 'is dealt with above
                Else
                    ' The event is reset only when the queue is empty, and then the worker waits
                    ' up to 10 seconds. An Enqueue followed by Set in DoDBConfigItem, or a stop
                    ' from Reload_Database, ends the wait early; otherwise the timeout lets
                    ' pending full saves be rechecked.
                    SaveItemThread_MRE.Reset()
                    SaveItemThread_MRE.WaitOne(10000, True)
                    ' The stop conditions are checked again right after waking, so a stop request
                    ' doesn't start another pass.
                    If HSDB Is Nothing OrElse bStopSaveItemThread Then Exit While
                End If
            End While
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' Any other exception ends the worker. A later DoDBConfigItem restarts it through
            ' SaveItemThreadInit, because IsAlive is then False.
            Util.LogDebugDB("Exception in SaveItemThreadProc: " & ex.Message)
            Util.LogError("The database save item thread has experienced an exception and is shut down - it may be necessary to restart the program: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the networks, devices and scenes chosen by SaveWhat; SaveEverything writes all three.
    ''' It returns True without writing when a save is already running or no load has finished. It
    ''' returns False when the file can't be found, its version can't be read, or an old-version
    ''' rebuild fails, and otherwise returns whether every section succeeded.
    ''' </summary>
    Friend Function SaveConfigDBReal(ByVal SaveWhat As Util.DBDoWhat) As Boolean
        Dim ZWS As clsZWScene
        Dim sName As String = ""
        Dim sValue As String = ""
        Dim LogicN As Short
        Dim dteStart As DateTime
        Dim bSQLOk As Boolean = True
        Dim FilenameTemp As String = ""

        If gDebugLog Then Util.LogDebugDB("SaveConfigDB-Start")
        ' A nested or concurrent call counts as success so that callers don't log a failure. The
        ' outer save already in progress does the writing.
        If gInConfigSave Then
            Util.LogDebugDB("SaveConfigDB-Exiting because we are already here.")
            Return True
        End If

        ' This stops an empty in-memory model from being written over the database before
        ' LoadConfig has filled it.
        If Not DBLoaded Then
            Util.LogDebugDB("SaveConfigDB-Exiting because DBLoaded=False.")
            Return True
        End If

        ' The guard and the timestamp are set before any work. Every return below clears the guard
        ' again, so it can't stay stuck on True.
        gInConfigSave = True
        gLastSaveConfigTime = DateTime.Now
        If gDebugLog Then Util.LogDebugDB("SaveConfigDB-Start time=" & gLastSaveConfigTime.ToString)

        If HSDB Is Nothing Then
            Util.LogDebugDB("SaveConfigDB-Initialized DB Class")
            HSDB = New ZWDatabase
        End If
        FilenameTemp = gConfigFilename.Trim
        ' Check_DB only points HSDB at an existing file and never creates one, so a missing
        ' database aborts the save with False.
        If Not Check_DB(FilenameTemp) Then
            gInConfigSave = False
            Return False
        End If

        Dim bReturnFailed As Boolean = False
        ' GetDBVersion reports an unreadable database through its ByRef flag, separately from the
        ' version number it returns.
        DBVersion_from_DB = HSDB.GetDBVersion(bReturnFailed)
        If bReturnFailed Then
            Util.LogDebugDB("SaveConfigDBReal called GetDBVersion which resulted in a return of Invalid DB")
            Util.LogError("An Invalid Database state was detected when attempting to retrieve the database version.")
            gInConfigSave = False
            Return False
        End If

        Util.LogDebugDB("SaveConfigDB-DB Version=" & DBVersion_from_DB.ToString & ", looking for " & (20140824).ToString)
        ' A version above 1 but below the expected 20140824 marks an older layout.
        ' Reload_Database(False) backs the file up and recreates it empty without saving, and the
        ' sections below then write the current data into the new file. Versions 0 and 1 skip this
        ' branch.
        If DBVersion_from_DB < 20140824 And DBVersion_from_DB > 1 Then
            Util.LogWarning("The configuration database is an older version.")
            Util.LogWarning("The current database will be copied to a backup name and a new database will be created under the current database name.")
            ' Reload_Database returns an empty string on success and a message otherwise. When it
            ' is called from the worker it doesn't wait for itself and clears the stop flag again
            ' before returning, so the worker keeps running.
            Dim sReturn As String = Reload_Database(False)
            If Not sReturn Is Nothing Then
                If sReturn.Trim <> "" Then
                    Util.LogDebugDB("SaveConfigDB-Failed Reload: " & sReturn)
                    bSQLOk = False
                    Util.LogError("SaveConfigDB Reloading DB: " & sReturn)
                    Util.LogError("Use 'Save As...' to save your configuration database now.")
                    gInConfigSave = False
                    Return False
                End If
            Else
                Util.LogDebugDB("SaveConfigDB-Failed Reload(2): " & sReturn)
                bSQLOk = False
                Util.LogError("SaveConfigDB Reloading DB: " & sReturn)
                Util.LogError("Use 'Save As...' to save your configuration database now.")
                gInConfigSave = False
                Return False
            End If
        End If

        ' Networks are written only if at least one exists and SaveWhat asks for networks or
        ' everything.
        If DM.Network_Count() < 1 Then
        Else
            If SaveWhat = Util.DBDoWhat.SaveZWNetwork Or SaveWhat = Util.DBDoWhat.SaveEverything Then
                dteStart = DateTime.Now
                If MyHSPI.bShutDown Then Util.LogInfo("Saving Z-Wave Network Information...")
                Util.LogDebugDB("SaveConfigDB-Saving Networks...")
                LogicN = 0
                Dim ZWN1 As clsZWNetwork_V3dot0 = Nothing
                Dim ZWNArray() As clsZWNetwork_V3dot0 = Nothing
                ZWNArray = DM.Network_Get_All
                If Not ZWNArray Is Nothing Then
                    If ZWNArray.Length > 0 Then
                        If MyHSPI.bShutDown Then Util.LogInfo("Finished: " & ZWNArray.Count.ToString & " Z-Wave Networks, applying changes to database...")
                        Try
                            For Each ZWN1 In ZWNArray
                                ' EmptyNetwork skips networks with no fully initialized interface
                                ' and no reported command classes, so a half-started network
                                ' doesn't overwrite stored data.
                                If EmptyNetwork(ZWN1) Then Continue For
                                ' A failed network is logged and marks the whole save as failed,
                                ' but the loop goes on with the remaining networks.
                                If Not HSDB.SaveZWNetwork(ZWN1) Then
                                    Util.LogError("Error - Save of the Z-Wave Nework " & ZWN1.HomeID & " to the database did not succeed - see the log for more details.")
                                    Util.LogDebugDB("Error - Save of the Z-Wave Network " & ZWN1.HomeID & " to the database did not succeed - see the log for more details.")
                                    bSQLOk = False
                                End If
                            Next

                        Catch ex As Exception
                            Util.LogError("Error - Exception during Save of the Z-Wave Network(s) to the database: " & ex.Message)
                            Util.LogDebugDB("Error - Exception during Save of the Z-Wave Network(s) to the database: " & ex.Message)
                            bSQLOk = False
                        End Try
                    End If
                End If
                Util.LogDebugDB("SaveConfigDB-Finished ZW Networks: " & ZWNArray.Count.ToString)
                If MyHSPI.bShutDown Then Util.LogInfo("Finished processing Z-Wave Network(s).")
            End If
        End If

        ' Device data is written only when at least one network and at least one device exist.
        If DM.Network_Count() < 1 OrElse DM.Device_Count() < 1 Then
        ElseIf SaveWhat = Util.DBDoWhat.SaveZWDevice Or SaveWhat = Util.DBDoWhat.SaveEverything Then
            dteStart = DateTime.Now
            If MyHSPI.bShutDown Then Util.LogInfo("Saving Z-Wave Devices Information...")

            Util.LogDebugDB("SaveConfigDB-Saving Devices...")
            LogicN = 0

            ' Each device's ZWData is collected so that all devices go to SaveZWData in a single
            ' call. Devices and devices without data are skipped.
            Dim ZWDList As New List(Of clsZWaveDataV3dot0)
            Dim DevArray As New List(Of clsZWaveDevice)
            DevArray = DM.Device_Get_All_Collection
            If Not DevArray Is Nothing Then
                If DevArray.Count > 0 Then
                    Dim dvDevice As clsZWaveDevice = Nothing
                    For Each dvDevice In DevArray
                        If dvDevice Is Nothing Then Continue For
                        If dvDevice.ZWData Is Nothing Then Continue For
                        ZWDList.Add(dvDevice.ZWData)
                    Next
                End If
            End If

            If ZWDList.Count > 0 Then
                If MyHSPI.bShutDown Then Util.LogInfo("Finished: " & ZWDList.Count.ToString & " Z-Wave Devices, applying changes to database...")
                Try
                    If Not HSDB.SaveZWData(ZWDList.ToArray) Then
                        Util.LogError("Error - Save of the Z-Wave Devices to the database did not succeed - see the log for more details.")
                        Util.LogDebugDB("Error - Save of the Z-Wave Devices to the database did not succeed - see the log for more details.")
                        bSQLOk = False
                    End If

                Catch ex As Exception
                    Util.LogError("Error - Exception during Save of the Z-Wave Devices to the database: " & ex.Message)
                    Util.LogDebugDB("Error - Exception during Save of the Z-Wave Devices to the database: " & ex.Message)
                    bSQLOk = False
                End Try
                Util.LogDebugDB("SaveConfigDB-Finished ZW Devices: " & ZWDList.Count.ToString)
                If MyHSPI.bShutDown Then Util.LogInfo("Finished processing Z-Wave Devices.")
            End If
        End If

        'NOTE: ZW scenes saves are performed in their entirety after changes (deleted and saved, rather than replacing existing)
        If SaveWhat = Util.DBDoWhat.SaveZWScene Or SaveWhat = Util.DBDoWhat.SaveEverything Then
            ' Unlike networks and devices, scenes are collected from every network and handed to
            ' SaveZWScenes as one complete list.
            dteStart = DateTime.Now
            LogicN = 0
            ' With no networks there are no scenes. The jump skips the scene section but still
            ' runs the filename update at ZW_Exit.
            If DM.Network_Count() < 1 Then GoTo ZW_Exit
            Dim ZWNArray() As clsZWNetwork_V3dot0 = Nothing
            Dim ZWSAllForReal As New List(Of clsZWScene)
            Dim ZWN1 As clsZWNetwork_V3dot0 = Nothing
            ZWNArray = DM.Network_Get_All
            If Not ZWNArray Is Nothing AndAlso ZWNArray.Count > 0 Then
                For Each ZWN1 In ZWNArray
                    If ZWN1 Is Nothing Then Continue For
                    If ZWN1.Scene_Count < 1 Then Continue For
                    For ViewN As Integer = 0 To ZWN1.Scene_Count_MinusOne
                        ZWS = ZWN1.Scene_Get_ByIndex(ViewN)
                        If ZWS Is Nothing Then Continue For
                        If Util.StringIsNullOrEmpty(ZWS.SceneName) Then Continue For
                        ' Single and double quotes are removed from the live scene objects
                        ' themselves, so the in-memory names change as well as the stored ones.
                        ZWS.SceneName = ZWS.SceneName.Replace("'", "")
                        ZWS.SceneName = ZWS.SceneName.Replace(ControlChars.Quote, "")
                        Try
                            ' LogicN counts the scenes gathered, for the shutdown progress message
                            ' only.
                            LogicN = LogicN + 1
                            ZWSAllForReal.Add(ZWS)
                        Catch ex As Exception
                            Util.LogError("Error: ZWScenes Pre-Process exception: " & ex.Message)
                            bSQLOk = False
                        End Try
                    Next
                Next
            End If
            If MyHSPI.bShutDown Then Util.LogInfo("Finished: " & LogicN.ToString & " Z-Wave Scenes, applying changes to the database...")
            Try
                ' The call happens even when the list is empty. A False return is only logged and
                ' leaves bSQLOk as it was; only an exception marks the scene save as failed.
                If Not HSDB.SaveZWScenes(ZWSAllForReal) Then
                    Util.LogError("Error - Save of the ZWave Scenes to the database did not succeed - see the log for more details.")
                    Util.LogDebugDB("Error - Save of the ZWave Scenes to the database did not succeed - see the log for more details.")
                End If
            Catch ex As Exception
                Util.LogError("Error - Exception during Save of the ZWave Scenes to the database: " & ex.Message)
                Util.LogDebugDB("Error - Exception during Save of the ZWave Scenes to the database: " & ex.Message)
                bSQLOk = False
            End Try
        End If


ZW_Exit:
        Util.LogDebugDB("SaveConfigDB-Connection Closed, saving filename")
        ' The stored name is the trimmed name with its last three characters replaced by ".db".
        ' For a trimmed name ending in ".db" this gives the same text, so the INI setting is
        ' rewritten only when gConfigFilename had surrounding spaces or another extension.
        If gConfigFilename <> Left(FilenameTemp, Len(FilenameTemp) - 3) & ".db" Then
            gConfigFilename = Left(FilenameTemp, Len(FilenameTemp) - 3) & ".db"
            Util.SaveINISetting("Settings", "gConfigFilename2", gConfigFilename)
        End If
        ' DBLoaded becomes True only after a clean save. A failed save leaves it as it was and
        ' logs an info message.
        If bSQLOk = False Then
            Util.LogInfo("There were errors generated during the save of the database item.  Please consult this log for more details and report any data loss to Contoso Automation.")
        Else
            DBLoaded = True
        End If
        Util.LogDebugDB("SaveConfigDB-Finished.  Result is: " & bSQLOk.ToString)
        gInConfigSave = False
        Return bSQLOk

    End Function

    ''' <summary>
    ''' Queues one database operation for the worker and returns True, or False during shutdown.
    ''' True means only that the item was queued, not that it was saved. The item is enqueued before
    ''' Set so that the worker finds it when it wakes, and SaveItemThreadInit then makes sure a
    ''' worker exists.
    ''' </summary>
    Friend Function DoDBConfigItem(DoWhat As Util.DBDoWhat, SaveThis As Object, Optional ref As Integer = 0) As Boolean
        Dim dbItem As New SaveDBItem
        If MyHSPI.bShutDown Then Return False
        dbItem.DoWhat = DoWhat
        dbItem.SaveThis = SaveThis
        dbItem.ref = ref
        If DataBaseQ Is Nothing Then DataBaseQ = New ConcurrentQueue(Of SaveDBItem)
        If SaveItemThread_MRE Is Nothing Then SaveItemThread_MRE = New ManualResetEvent(False)
        DataBaseQ.Enqueue(dbItem)
        SaveItemThread_MRE.Set()
        'if the thread is not running then start it up
        SaveItemThreadInit()
        Return True
    End Function


    ''' <summary>
    ''' Saves the single network, device or scene in SaveThis; the labels form a chain where only
    ''' the section matching DoWhat does any work. The save timestamp is set before any check. It
    ''' returns False for full-save requests, for Nothing, and when Check_DB fails, since Exit
    ''' Function returns the default False. It returns True when a cast object or its data is
    ''' Nothing, because the jumps skip ahead with bSQLOk still True.
    ''' </summary>
    Private Function DoDBConfigSaveReal(DoWhat As Util.DBDoWhat, SaveThis As Object) As Boolean
        Dim ZWS As clsZWScene
        Dim sName As String = ""
        Dim sValue As String = ""
        Dim dteStart As Date
        Dim sCCV As String = ""
        Dim bSQLOk As Boolean = True
        Dim FilenameTemp As String = ""
        gLastSaveConfigTime = DateTime.Now
        If DoWhat = Util.DBDoWhat.SaveEverything Then Return False
        If SaveThis Is Nothing Then Return False
        Dim zND1 As clsZWNetwork_V3dot0
        Dim zDV1 As clsZWaveDevice
        If HSDB Is Nothing Then HSDB = New ZWDatabase
        FilenameTemp = gConfigFilename.Trim
        If Not Check_DB(FilenameTemp) Then
            Exit Function
        End If
        If DoWhat = Util.DBDoWhat.SaveZWNetwork Then
            zND1 = Nothing
            ' CType raises an exception if SaveThis isn't a network. That happens outside any Try
            ' here, so the worker's catch logs it as a failed item.
            zND1 = CType(SaveThis, clsZWNetwork_V3dot0)
            If zND1 Is Nothing Then GoTo ZWDData_Items
            If ValidHomeID(zND1.HomeIDRaw) = False Then GoTo ZWDData_Items
            Try
                dteStart = DateTime.Now
                ' An empty network counts as a successful save without writing, matching the skip
                ' in SaveConfigDBReal.
                If EmptyNetwork(zND1) Then
                    bSQLOk = True
                Else
                    ' Modified is cleared before the write, so a failed write also leaves the
                    ' network marked as unmodified.
                    zND1.Modified = False
                    bSQLOk = HSDB.SaveZWNetwork(zND1)
                End If
            Catch ex As Exception
                Util.LogError("Error: Database ZWNetwork update section error " & ex.Message)
                bSQLOk = False
            End Try
        End If

ZWDData_Items:
        If DoWhat = Util.DBDoWhat.SaveZWDevice Then
            zDV1 = Nothing
            zDV1 = CType(SaveThis, clsZWaveDevice)
            If zDV1 Is Nothing Then GoTo ZWScenes_Items
            If zDV1.ZWData Is Nothing Then GoTo ZWScenes_Items
            Dim ZWDList As New List(Of clsZWaveDataV3dot0)
            ' SaveZWData takes an array, so the one device's data is wrapped in a one-element
            ' array, the same call the full save makes for all devices.
            ZWDList.Add(zDV1.ZWData)
            Try
                dteStart = DateTime.Now
                bSQLOk = HSDB.SaveZWData(ZWDList.ToArray)
            Catch ex As Exception
                Util.LogError("Error: Database ZWData update section error " & ex.Message)
                bSQLOk = False
            End Try
        End If

ZWScenes_Items:
        If DoWhat = Util.DBDoWhat.SaveZWScene Then
            dteStart = DateTime.Now
            ZWS = CType(SaveThis, clsZWScene)
            If ZWS Is Nothing Then GoTo ZW_Exit
            ' A scene without a name is skipped without counting as a failure; the full save skips
            ' unnamed scenes in the same way.
            If Util.StringIsNullOrEmpty(ZWS.SceneName) Then GoTo ZW_Exit
            Dim ZWSList As New List(Of clsZWScene)
            ZWSList.Add(ZWS)
            Try
                dteStart = DateTime.Now
                bSQLOk = HSDB.SaveZWScenes(ZWSList)
            Catch ex As Exception
                Util.LogError("Error: Database ZWSCENE update section error: " & ex.Message)
                bSQLOk = False
            End Try
        End If
ZW_Exit:
        If bSQLOk = False Then
            Util.LogWarning("There were errors generated during the save of the database item.  Please consult this log for more details and report any data loss to Contoso Automation.")
        End If
        Return bSQLOk
    End Function

    ''' <summary>
    ''' Resolves sFile, creates the database when the file is missing, and points HSDB at it,
    ''' returning False for an empty name, a failed create or any exception. A path under gExePath
    ''' is kept; any other name is placed under gExePath\Data\Z-Wave. The third prefix test covers
    ''' the first two, since both start with gExePath. Example: "Z-Wave.db" becomes
    ''' gExePath\Data\Z-Wave\Z-Wave.db.
    ''' </summary>
    Friend Function Check_And_Create_DB(ByVal sFile As String) As Boolean
        If sFile Is Nothing Then Return False
        If String.IsNullOrEmpty(sFile.Trim) Then Return False
        Dim bIsApp As Boolean = False
        Try
            sFile = Util.FixPath(sFile).Trim
            bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper & "\Data\Z-Wave\".ToUpper))
            If bIsApp = False Then bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper & "\Data\".ToUpper))
            If bIsApp = False Then bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper))
            If bIsApp = False Then sFile = Util.FixPath(gExePath & "\Data\Z-Wave\" & sFile)
            ' The extension check is case-insensitive because the name is upper-cased first, so
            ' ".DB" and ".db" both pass.
            If Right(sFile.ToUpper, 3) = ".DB" Then
                If System.IO.File.Exists(Util.FixPath(sFile)) = False Then
                    If Not HSDB.CreateDB(Util.FixPath(sFile)) Then
                        Util.LogError("Error creating new database.")
                        Return False
                    End If
                    Util.LogInfo("Created new database " & sFile)
                    HSDB.SetDB(sFile)
                Else
                    HSDB.SetDB(sFile)
                End If
            Else
                ' A name without a .db ending is logged as an error but still used: its last three
                ' characters are dropped and ".db" is appended before the file is looked for or
                ' created.
                Util.LogError("Error: SaveConfig was passed a filename that does not appear to have a DB extension: " & sFile)
                If System.IO.File.Exists(Util.FixPath(Left(sFile, Len(sFile) - 3) & ".db")) = False Then
                    If Not HSDB.CreateDB(Left(sFile, Len(sFile) - 3) & ".db") Then
                        Util.LogError("A new configuration database was NOT created.")
                        Return False
                    End If
                    Util.LogInfo("A new configuration database was created successfully.")
                    HSDB.SetDB(Left(sFile, Len(sFile) - 3) & ".db")
                Else
                    HSDB.SetDB(Left(sFile, Len(sFile) - 3) & ".db")
                End If
            End If
            Return True
        Catch ex As Exception
            Util.LogInfo("Error creating or accessing Z-Wave database: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same path resolution as Check_And_Create_DB, but it never creates a file. A missing file
    ''' returns False, and an existing one is set on HSDB. Both save routines call it first, so
    ''' saves never create a database.
    ''' </summary>
    Friend Function Check_DB(ByVal sFile As String) As Boolean
        If sFile Is Nothing Then Return False
        If String.IsNullOrEmpty(sFile.Trim) Then Return False
        Dim bIsApp As Boolean = False
        Try
            sFile = Util.FixPath(sFile).Trim
            bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper & "\Data\Z-Wave\".ToUpper))
            If bIsApp = False Then bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper & "\Data\".ToUpper))
            If bIsApp = False Then bIsApp = sFile.ToUpper.StartsWith(Util.FixPath(gExePath.ToUpper))
            If bIsApp = False Then sFile = Util.FixPath(gExePath & "\Data\Z-Wave\" & sFile)
            If Right(sFile.ToUpper, 3) = ".DB" Then
                If System.IO.File.Exists(Util.FixPath(sFile)) = False Then
                    Return False
                Else
                    HSDB.SetDB(sFile)
                End If
            Else
                Util.LogError("Error: SaveConfig was passed a filename that does not appear to have a DB extension: " & sFile)
                If System.IO.File.Exists(Util.FixPath(Left(sFile, Len(sFile) - 3) & ".db")) = False Then
                    Return False
                Else
                    HSDB.SetDB(Left(sFile, Len(sFile) - 3) & ".db")
                End If
            End If
            Return True
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Exception in Check_DB: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a network is too incomplete to save. It returns True for Nothing, for a
    ''' network with no interfaces, and when no interface has finished full initialization.
    ''' Otherwise it returns False if any node slot from 1 to 232 reports more than one supported
    ''' command-class byte. An exception while checking interfaces falls through to that count; an
    ''' exception while counting returns False, so the network is saved.
    ''' </summary>
    Private Function EmptyNetwork(ByRef zNet As clsZWNetwork_V3dot0) As Boolean
        If zNet Is Nothing Then Return True
        Dim nCCCount As Integer = 0
        Dim ZST As clsZWDataManager.clsZWStuff = zNet.GetStuff
        If ZST Is Nothing Then Return True
        Try
            If ZST.IFace_Count < 1 Then Return True
            Dim Ziface As ZWaveAPI = Nothing
            Dim bGotInit As Boolean = False
            For i As Integer = 0 To ZST.IFace_Count_MinusOne
                Ziface = ZST.IFace_Get_ByIndex(i)
                If Ziface Is Nothing Then Continue For
                If Not Ziface.InitFull Then Continue For
                bGotInit = True
                Exit For
            Next
            If bGotInit = False Then Return True
        Catch ex As Exception

        End Try

        Try
            ' The Byte counter ends at 232, well below 255, so it can't overflow. Every slot is
            ' checked even after the first hit, but only whether the count is above zero matters.
            For nCC As Byte = 1 To 232
                If Not zNet.Classes_Supported(nCC) Is Nothing Then
                    If zNet.Classes_Supported(nCC).Length > 1 Then
                        nCCCount = nCCCount + 1
                    End If
                End If
            Next
            If nCCCount > 0 Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Escapes text for use inside an SQL string literal by doubling each single quote, without
    ''' adding surrounding quotes. Nothing or empty gives "". Example: it's becomes it''s.
    ''' </summary>
    Public Function DBText(ByRef sIn As String) As String
        If sIn Is Nothing Then Return ""
        If Util.StringIsNullOrEmpty(sIn) Then Return ""
        Return sIn.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Like DBText but wraps the result in single quotes, so Nothing or empty gives the empty
    ''' literal '' and it's gives 'it''s'.
    ''' </summary>
    Public Function DBTextQ(ByRef sIn As String) As String
        If sIn Is Nothing Then Return "''"
        If Util.StringIsNullOrEmpty(sIn) Then Return "''"
        Return "'" & sIn.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Quotes a date for SQL using DFMT. The call passes no culture, so the current culture's time
    ''' separator is used.
    ''' </summary>
    Public Function DBDateQ(ByRef dteIn As Date) As String
        Return "'" & dteIn.ToString(DFMT) & "'"
    End Function

    ''' <summary>
    ''' True only for DBNull values. Nothing and any other value give False.
    ''' </summary>
    Public Function CheckNull(ByRef CheckItem As Object) As Boolean
        If TypeOf CheckItem Is System.DBNull Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies clsitem into dbitem by reference when the two differ, using late-bound comparisons.
    ''' Types whose name contains "string" in any case treat DBNull as "" before comparing, and
    ''' Nothing against "" counts as equal, so no write happens for that pair. For other types
    ''' DBNull is always replaced, and other values are replaced only when unequal.
    ''' </summary>
    Public Sub DBItemCheck(ByRef dbitem As Object, ByRef clsitem As Object, itype As String)
        Dim sConv As String = ""
        If itype.ToUpper.Contains("STRING") Then
            sConv = Util.IIf(TypeOf dbitem Is System.DBNull, "", dbitem)
            If sConv <> clsitem Then
                If dbitem Is Nothing And clsitem = "" Then
                    ' do nothing, same thing really.
                Else
                    dbitem = clsitem
                End If
            End If
        Else
            If TypeOf dbitem Is System.DBNull Then
                dbitem = clsitem
            Else
                If dbitem <> clsitem Then dbitem = clsitem
            End If
        End If
    End Sub

    ' --------------------------------------------------------------------------------------------------------------------------------
    ' ----- Conversion routines between V1 / V2+ database clsZWaveDevice Key/Value Class and Storage class -----
    ' --------------------------------------------------------------------------------------------------------------------------------
    Friend Function Convert_ROOT_to_DBStorage(ByRef ZWR As clsZWaveRoot_3dot0) As Database_Storage.clsDBStore
        ' Flattens a V3 root node into a named key/value store for the database, returning Nothing
        ' for a Nothing root or any exception. sName holds the key being written, so the error log
        ' names the field that failed.
        If ZWR Is Nothing Then Return Nothing
        Dim s As New Database_Storage.clsDBStore
        Dim sName As String = ""
        Try
            sName = "Associations" : s.AddNamed(sName, ZWR.Associations)
            sName = "BasicType" : s.AddNamed(sName, ZWR.BasicType)
            sName = "Capability" : s.AddNamed(sName, ZWR.Capability)
            sName = "ConfigParametersAll" : s.AddNamed(sName, ZWR.ConfigParametersAll)
            sName = "Exists" : s.AddNamed(sName, ZWR.Exists)
            sName = "GenericType" : s.AddNamed(sName, ZWR.GenericType)
            sName = "Got_Assoc_Group_Limits" : s.AddNamed(sName, ZWR.Got_Assoc_Group_Limits)
            sName = "HomeIDRaw" : s.AddNamed(sName, ZWR.HomeIDRaw)
            sName = "IgnorantNonListener" : s.AddNamed(sName, ZWR.IgnorantNonListener)
            sName = "Manufacturer_ID" : s.AddNamed(sName, ZWR.Manufacturer_ID)
            sName = "Manufacturer_Prod_ID" : s.AddNamed(sName, ZWR.Manufacturer_Prod_ID)
            sName = "Manufacturer_Prod_Type" : s.AddNamed(sName, ZWR.Manufacturer_Prod_Type)
            sName = "Multi_Channel_Endpoint_Caps" : s.AddNamed(sName, ZWR.Multi_Channel_Endpoint_Caps)
            sName = "Multi_Instance_Info" : s.AddNamed(sName, ZWR.Multi_Instance_Info)
            sName = "Neighbor_Info" : s.AddNamed(sName, ZWR.Neighbor_Info)
            sName = "Neighbor_Info_Updated" : s.AddNamed(sName, ZWR.Neighbor_Info_Updated)
            sName = "Node_Location_Retrieved" : s.AddNamed(sName, ZWR.Node_Location_Retrieved)
            sName = "Node_Name_Retrieved" : s.AddNamed(sName, ZWR.Node_Name_Retrieved)
            Try
                ' The combined Node_Version key is removed and the split Node_Version_* keys below
                ' are written in its place. The removal is on a fresh store, so its exception is
                ' ignored. Convert_DBStorage_to_ROOT still reads Node_Version when it is present.
                sName = "Node_Version" : s.RemoveNamed(sName)
            Catch ex As Exception
            End Try
            sName = "Node_Version_App" : s.AddNamed(sName, ZWR.Node_Version_Info._App)
            sName = "Node_Version_AppString" : s.AddNamed(sName, ZWR.Node_Version_Info._AppString)
            ' The library type is stored as a Byte. Convert.ToByte raises an exception for values
            ' above 255, which aborts the whole conversion; the reader casts the value back to
            ' Integer.
            sName = "Node_Version_LibType" : s.AddNamed(sName, Convert.ToByte(ZWR.Node_Version_Info._LibType))
            sName = "Node_Version_ZWave" : s.AddNamed(sName, ZWR.Node_Version_Info._ZWave)
            sName = "Node_Version_Hardware" : s.AddNamed(sName, ZWR.Node_Version_Info._Hardware)
            sName = "Node_Version_Firm_Sub_0" : s.AddNamed(sName, ZWR.Node_Version_Info._Firm_Sub_0)
            sName = "Node_Version_Firm_Sub_1" : s.AddNamed(sName, ZWR.Node_Version_Info._Firm_Sub_1)
            sName = "Node_Version_Firm_Sub_2" : s.AddNamed(sName, ZWR.Node_Version_Info._Firm_Sub_2)
            sName = "NodeID" : s.AddNamed(sName, ZWR.NodeID)
            sName = "Reserved" : s.AddNamed(sName, ZWR.Reserved)
            sName = "Security" : s.AddNamed(sName, ZWR.Security)
            sName = "SecuritySchemeDone" : s.AddNamed(sName, ZWR.SecuritySchemeDone)
            sName = "Set_Remote_Interface" : s.AddNamed(sName, ZWR.Set_Remote_Interface)
            sName = "SpecificType" : s.AddNamed(sName, ZWR.SpecificType)
            ' The wake-up queue is stored here, but Convert_DBStorage_to_ROOT has an empty case
            ' for this key, so it isn't rebuilt from this store.
            sName = "WakeUp_CQ" : s.AddNamed(sName, ZWR.WakeUp_CQ)
            sName = "WakeUp_Support" : s.AddNamed(sName, ZWR.WakeUp_Support)
            Dim BA() As Byte = Nothing
            Try
                ' Z-Wave Plus data is stored as serialized bytes. If serialization fails, Nothing
                ' is stored and the rest of the root is still saved.
                Util.SerializeObject(ZWR.ZWPlusInfo, BA)
            Catch ex As Exception
                BA = Nothing
            End Try
            sName = "ZWPlusInfo" : s.AddNamed(sName, BA)
            Return s
        Catch ex As Exception
            Util.LogError("Exception moving Z-Wave ROOT data into database storage object (Last field=" & sName & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the nine basic node fields of a V1 root into V1 storage. Returns Nothing for a
    ''' Nothing input or any exception.
    ''' </summary>
    Friend Function Convert_ROOTV1_to_STORAGEV1(ByRef ZWR As clsZWaveRoot) As clsZWaveRootSTORAGE
        If ZWR Is Nothing Then Return Nothing
        Dim znRS As New clsZWaveRootSTORAGE
        Try
            znRS.BasicType = ZWR.BasicType
            znRS.Capability = ZWR.Capability
            znRS.Exists = ZWR.Exists
            znRS.GenericType = ZWR.GenericType
            znRS.HomeIDRaw = ZWR.HomeIDRaw
            znRS.NodeID = ZWR.NodeID
            znRS.Reserved = ZWR.Reserved
            znRS.Security = ZWR.Security
            znRS.SpecificType = ZWR.SpecificType
            Return znRS
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Exception in Convert ROOT V1 to Storage V1: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a V3 root from a key/value store. NodeID and HomeIDRaw are required and are read
    ''' first because the constructor needs them. The remaining keys are matched case-insensitively
    ''' in one pass, then a second pass applies the combined Node_Version string. Any failed cast in
    ''' the main pass returns Nothing and logs the last key read.
    ''' </summary>
    Friend Function Convert_DBStorage_to_ROOT(ByRef DBS As Database_Storage.clsDBStore) As clsZWaveRoot_3dot0
        If DBS Is Nothing Then Return Nothing
        Dim ZWR As clsZWaveRoot_3dot0 = Nothing
        Dim nNodeID As Byte
        Try
            nNodeID = CType(DBS.GetNamed("NodeID"), Byte)
        Catch ex As Exception
            Util.LogDebug("Failed to read the Node ID from the clsDBStore object for ROOT.")
            Return Nothing
        End Try
        Dim bHomeIDRaw() As Byte
        Try
            bHomeIDRaw = CType(DBS.GetNamed("HomeIDRaw"), Byte())
        Catch ex As Exception
            Util.LogDebug("Failed to read the raw HomeID from the clsDBStore object for ROOT.")
            Return Nothing
        End Try
        Try
            ZWR = New clsZWaveRoot_3dot0(nNodeID, bHomeIDRaw)
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZWR in Convert DB storage to ROOT: " & ex.Message)
            Return Nothing
        End Try

        Dim sNamed As String = ""
        Try
            Dim sKeys() As String = DBS.GetNamedKeys
            For Each sNamed In sKeys
                Select Case sNamed.Trim().ToLower
                    Case "Associations".ToLower
                        Dim zObj As Object = Nothing
                        Try
                            zObj = DBS.GetNamed(sNamed.Trim)
                        Catch ex As Exception
                            zObj = Nothing
                        End Try
                        ' A value read as Nothing is read again as the V3 association type, then
                        ' as the V2 type. A V2 result is converted group by group into a new V3
                        ' object.
                        If zObj Is Nothing Then
                            Dim ANew As Class_NoObfuscation.clsAssInformationV3 = Nothing
                            Try
                                ANew = CType(DBS.GetNamed(sNamed.Trim), Class_NoObfuscation.clsAssInformationV3)
                            Catch ex As Exception
                                ANew = Nothing
                            End Try
                            If ANew IsNot Nothing Then
                                ZWR.Associations = ANew
                            Else
                                Dim AOld As Class_NoObfuscation.clsAssInformationV2 = Nothing
                                Try
                                    AOld = CType(DBS.GetNamed(sNamed.Trim), Class_NoObfuscation.clsAssInformationV2)
                                Catch ex As Exception
                                    AOld = Nothing
                                End Try
                                Try
                                    If AOld IsNot Nothing Then
                                        ZWR.Associations = New Class_NoObfuscation.clsAssInformationV3
                                        ' For each group number in the V2 list, every node
                                        ' endpoint is copied into a new V3 group detail keyed by
                                        ' that number. AddGroup registers the group before Item
                                        ' sets its contents. Groups whose detail is Nothing are
                                        ' skipped, and an exception leaves the groups converted so
                                        ' far in place.
                                        For Each AC As Byte In AOld.AssGroupList
                                            Dim ad As Class_NoObfuscation.clsAssInformationV2.clsAssDetailMulti = AOld.Item(AC)
                                            Dim V3 As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2
                                            If Not ad Is Nothing Then
                                                V3 = New Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2(AC)
                                                For Each AN As Class_NoObfuscation.AssNodeEnd In ad.Associations
                                                    V3.AddAssNode(AN)
                                                Next
                                                ZWR.Associations.AddGroup(AC)
                                                ZWR.Associations.Item(AC) = V3
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf TypeOf zObj Is Class_NoObfuscation.clsAssInformationV2 Then
                            Dim AOld As Class_NoObfuscation.clsAssInformationV2 = Nothing
                            Try
                                AOld = CType(zObj, Class_NoObfuscation.clsAssInformationV2)
                            Catch ex As Exception
                                AOld = Nothing
                            End Try
                            Try
                                If AOld IsNot Nothing Then
                                    ZWR.Associations = New Class_NoObfuscation.clsAssInformationV3
                                    For Each AC As Byte In AOld.AssGroupList
                                        Dim ad As Class_NoObfuscation.clsAssInformationV2.clsAssDetailMulti = AOld.Item(AC)
                                        Dim V3 As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2
                                        If Not ad Is Nothing Then
                                            V3 = New Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2(AC)
                                            For Each AN As Class_NoObfuscation.AssNodeEnd In ad.Associations
                                                V3.AddAssNode(AN)
                                            Next
                                            ZWR.Associations.AddGroup(AC)
                                            ZWR.Associations.Item(AC) = V3
                                        End If
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                        ElseIf TypeOf zObj Is Class_NoObfuscation.clsAssInformationV3 Then
                            Try
                                ZWR.Associations = CType(zObj, Class_NoObfuscation.clsAssInformationV3)
                            Catch ex As Exception
                            End Try
                        End If
                    Case "BasicType".ToLower : ZWR.BasicType = CByte(DBS.GetNamed(sNamed.Trim))
                    Case "Capability".ToLower : ZWR.Capability = CByte(DBS.GetNamed(sNamed.Trim))
                    Case "ConfigParametersAll".ToLower
                        Dim Clist() As Class_NoObfuscation.clsConfigParameter = CType(DBS.GetNamed(sNamed.Trim), Class_NoObfuscation.clsConfigParameter())
                        If Clist IsNot Nothing AndAlso Clist.Length > 0 Then
                            For Each CPC As Class_NoObfuscation.clsConfigParameter In Clist
                                ' Only parameter numbers above zero are kept, each placed in the
                                ' root's indexed Item by its own number, so a later entry with the
                                ' same number replaces an earlier one.
                                If CPC.Parameter > 0 Then ZWR.Item(CPC.Parameter) = CPC
                            Next
                        End If
                    Case "Exists".ToLower : ZWR.Exists = CBool(DBS.GetNamed(sNamed.Trim))
                    Case "GenericType".ToLower : ZWR.GenericType = CByte(DBS.GetNamed(sNamed.Trim))
                    Case "IgnorantNonListener".ToLower : ZWR.IgnorantNonListener = CBool(DBS.GetNamed(sNamed.Trim))
                    Case "Manufacturer_ID".ToLower : ZWR.Manufacturer_ID = CInt(DBS.GetNamed(sNamed.Trim))
                    Case "Manufacturer_Prod_ID".ToLower : ZWR.Manufacturer_Prod_ID = CUShort(DBS.GetNamed(sNamed.Trim))
                    Case "Manufacturer_Prod_Type".ToLower : ZWR.Manufacturer_Prod_Type = CUShort(DBS.GetNamed(sNamed.Trim))
                    Case "Multi_Channel_Endpoint_Caps".ToLower : ZWR.Multi_Channel_Endpoint_Caps = CType(DBS.GetNamed(sNamed.Trim), List(Of Class_NoObfuscation.MCPacket))
                    Case "Multi_Instance_Info".ToLower : ZWR.Multi_Instance_Info = CType(DBS.GetNamed(sNamed.Trim), Class_NoObfuscation.MIPacket)
                    Case "Neighbor_Info".ToLower : ZWR.Neighbor_Info = CType(DBS.GetNamed(sNamed.Trim), Byte())
                    Case "Neighbor_Info_Updated".ToLower : ZWR.Neighbor_Info_Updated = CType(DBS.GetNamed(sNamed.Trim), DateTime)
                    Case "Node_Location_Retrieved".ToLower : ZWR.Node_Location_Retrieved = CType(DBS.GetNamed(sNamed.Trim), String)
                    Case "Node_Name_Retrieved".ToLower : ZWR.Node_Name_Retrieved = CType(DBS.GetNamed(sNamed.Trim), String)
                    Case "Node_Version_App".ToLower : ZWR.Node_Version_Info._App = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Node_Version_AppString".ToLower : ZWR.Node_Version_Info._AppString = CType(DBS.GetNamed(sNamed.Trim), String)
                    Case "Node_Version_LibType".ToLower : ZWR.Node_Version_Info._LibType = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "Node_Version_ZWave".ToLower : ZWR.Node_Version_Info._ZWave = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Node_Version_Hardware".ToLower : ZWR.Node_Version_Info._Hardware = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "Node_Version_Firm_Sub_0".ToLower : ZWR.Node_Version_Info._Firm_Sub_0 = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Node_Version_Firm_Sub_1".ToLower : ZWR.Node_Version_Info._Firm_Sub_1 = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Node_Version_Firm_Sub_2".ToLower : ZWR.Node_Version_Info._Firm_Sub_2 = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Reserved".ToLower : ZWR.Reserved = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "Security".ToLower : ZWR.Security = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "SecuritySchemeDone".ToLower : ZWR.SecuritySchemeDone = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "Set_Remote_Interface".ToLower : ZWR.Set_Remote_Interface = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "SpecificType".ToLower : ZWR.SpecificType = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    ' The wake-up queue key is read but not applied, so the rebuilt root keeps
                    ' whatever queue its constructor set up.
                    Case "WakeUp_CQ".ToLower
                    Case "WakeUp_Support".ToLower : ZWR.WakeUp_Support = CType(DBS.GetNamed(sNamed.Trim), ZW_ConstantsEnums.strWakeUp_Supported)
                    Case "ZWPlusInfo".ToLower
                        Try
                            Dim BA() As Byte = Nothing
                            BA = CType(DBS.GetNamed(sNamed.Trim), Byte())
                            If BA IsNot Nothing Then
                                Try
                                    ' The field is cleared first and then filled by reference by
                                    ' DeSerializeObject. If deserialization fails it stays Nothing
                                    ' and only a debug line is logged.
                                    ZWR.ZWPlusInfo = Nothing
                                    Util.DeSerializeObject(BA, ZWR.ZWPlusInfo, "Convert DBStorage to Root", True)
                                Catch ex As Exception
                                    Util.LogDebug("Failed to deserialize Z-Wave Plus Info for node " & ZWR.NodeID.ToString & ": " & ex.Message)
                                End Try
                            End If
                        Catch ex As Exception
                            ZWR.ZWPlusInfo = Nothing
                            Util.LogError("Exception converting DBStore to ZWPlusInfo: " & ex.Message)
                        End Try
                    Case Else
                End Select
            Next


            ' The combined Node_Version string is applied after the main pass, so its parsed
            ' library and application versions override any split values read there. Only the
            ' first matching key is used.
            For Each sNamed In sKeys
                Select Case sNamed.Trim.ToLower
                    Case "Node_Version".ToLower
                        Dim sNodeVersion As String = ""
                        sNodeVersion = CType(DBS.GetNamed(sNamed.Trim), String)
                        If Not sNodeVersion Is Nothing AndAlso Not String.IsNullOrEmpty(sNodeVersion.Trim) Then
                            ZWR.Node_Version_Info._ZWave = ZWave_Lib_Version(sNodeVersion)
                            ZWR.Node_Version_Info._App = ZWave_App_Version(sNodeVersion)
                        End If
                        Exit For
                End Select
            Next
            ' An empty application version string is filled from the numeric version. Example:
            ' _App 3.5 gives "3.5", written with the current culture's decimal separator.
            If ZWR.Node_Version_Info._AppString = "" Then ZWR.Node_Version_Info._AppString = ZWR.Node_Version_Info._App.ToString
            Return ZWR
        Catch ex As Exception
            Util.LogError("Exception converting DBStore to Z-Wave ROOT object(Last field=" & sNamed & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a V3 root from a typed V2 storage object, converting V2 associations to V3 and stored
    ''' multi-channel command-class bytes back into command class values. Any exception after the
    ''' root is created returns Nothing, so a partly filled root is never handed back.
    ''' </summary>
    Friend Function Convert_STORAGE_to_ROOT(ByRef RS As clsZWaveRootSTORAGE_V2) As clsZWaveRoot_3dot0
        If RS Is Nothing Then Return Nothing
        Dim ZWR As clsZWaveRoot_3dot0 = Nothing
        Try
            ZWR = New clsZWaveRoot_3dot0(RS.NodeID, RS.HomeIDRaw)
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZWR in Convert storage to ROOT: " & ex.Message)
            Return Nothing
        End Try
        Try
            ZWR.BasicType = RS.BasicType
            ZWR.Capability = RS.Capability
            ZWR.Exists = RS.Exists
            ZWR.GenericType = RS.GenericType
            ZWR.Reserved = RS.Reserved
            ZWR.Security = RS.Security
            ZWR.SpecificType = RS.SpecificType
            ' Association conversion is wrapped twice, so a bad association set leaves the root
            ' without associations while the rest of the conversion goes on.
            Try
                Dim AOld As Class_NoObfuscation.clsAssInformationV2 = Nothing
                Try
                    AOld = RS.Associations
                Catch ex As Exception
                    AOld = Nothing
                End Try
                Try
                    If AOld IsNot Nothing Then
                        ZWR.Associations = New Class_NoObfuscation.clsAssInformationV3
                        For Each AC As Byte In AOld.AssGroupList
                            Dim ad As Class_NoObfuscation.clsAssInformationV2.clsAssDetailMulti = AOld.Item(AC)
                            Dim V3 As Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2
                            If Not ad Is Nothing Then
                                V3 = New Class_NoObfuscation.clsAssInformationV3.clsAssDetailMultiV2(AC)
                                For Each AN As Class_NoObfuscation.AssNodeEnd In ad.Associations
                                    V3.AddAssNode(AN)
                                Next
                                ZWR.Associations.AddGroup(AC)
                                ZWR.Associations.Item(AC) = V3
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try

            If RS.ConfigParameters IsNot Nothing AndAlso RS.ConfigParameters.Length > 0 Then
                For Each CPC As Class_NoObfuscation.clsConfigParameter In RS.ConfigParameters
                    If CPC.Parameter > 0 Then ZWR.Item(CPC.Parameter) = CPC
                Next
            End If
            ZWR.IgnorantNonListener = RS.IgnorantNonListener
            ZWR.Manufacturer_ID = RS.Manufacturer_ID
            ZWR.Manufacturer_Prod_ID = RS.Manufacturer_Prod_ID
            ZWR.Manufacturer_Prod_Type = RS.Manufacturer_Prod_Type
            ' Each stored endpoint's command-class bytes are widened one by one into a new list of
            ' command class values, and the endpoint number and generic and specific types are
            ' copied across.
            If RS.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso RS.Multi_Channel_Endpoint_Caps.Count > 0 Then
                ZWR.Multi_Channel_Endpoint_Caps = New List(Of Class_NoObfuscation.MCPacket)
                Dim mc As New Class_NoObfuscation.MCPacket
                For Each mc1 As Class_NoObfuscation.MCPacketSTORAGE In RS.Multi_Channel_Endpoint_Caps
                    mc.CC = New List(Of Zensys.ZWave.CommandClasses.Types)
                    For Each cc As Byte In mc1.CC
                        mc.CC.Add(cc)
                    Next
                    mc.EP = mc1.EP
                    mc.Generic = mc1.Generic
                    mc.Specific = mc1.Specific
                    ZWR.Multi_Channel_Endpoint_Caps.Add(mc)
                Next
            End If
            ' A new multi-instance object is filled from storage. A Nothing Multi_Instance_Info in
            ' storage raises an exception here, and the outer catch then returns Nothing.
            ZWR.Multi_Instance_Info = New Class_NoObfuscation.MIPacket
            ZWR.Multi_Instance_Info.MICC = RS.Multi_Instance_Info.MICC
            ZWR.Multi_Instance_Info.MICCCount = RS.Multi_Instance_Info.MICCCount
            ZWR.Neighbor_Info = RS.Neighbor_Info
            ZWR.Neighbor_Info_Updated = RS.Neighbor_Info_Updated
            ZWR.Node_Location_Retrieved = RS.Node_Location_Retrieved
            ZWR.Node_Name_Retrieved = RS.Node_Name_Retrieved
            Dim sNodeInfo As String = ""
            ' The stored version string is parsed into separate library and application versions.
            ' An empty or Nothing string leaves the root's defaults.
            sNodeInfo = RS.Node_Version
            If Not sNodeInfo Is Nothing AndAlso Not String.IsNullOrEmpty(sNodeInfo.Trim) Then
                ZWR.Node_Version_Info._ZWave = ZWave_Lib_Version(sNodeInfo)
                ZWR.Node_Version_Info._App = ZWave_App_Version(sNodeInfo)
            End If
            ZWR.SecuritySchemeDone = RS.SecuritySchemeDone
            ZWR.Set_Remote_Interface = RS.Set_Remote_Interface
            ' The wake-up queue always starts empty. Each non-empty stored byte array that
            ' deserializes is enqueued in stored order; entries that fail are skipped without a
            ' log.
            ZWR.WakeUp_CQ = New Queue
            If RS.WakeUp_CQ_Storage IsNot Nothing AndAlso RS.WakeUp_CQ_Storage.Count > 0 Then
                Dim BA() As Byte = Nothing
                Dim wuQI As clsWakeUp_Queue_Item = Nothing
                For Each BA In RS.WakeUp_CQ_Storage
                    If BA Is Nothing Then Continue For
                    If BA.Length < 1 Then Continue For
                    wuQI = New clsWakeUp_Queue_Item
                    Try
                        If Util.DeSerializeObject(BA, wuQI, "[Convert Storage to Root, Wake-Up Queue]", False) Then
                            ZWR.WakeUp_CQ.Enqueue(wuQI)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            ZWR.WakeUp_Support = RS.WakeUp_Support
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error populating ZWR in Convert storage to ROOT: " & ex.Message)
            Return Nothing
        End Try
        Return ZWR
    End Function

    ''' <summary>
    ''' V1 storage holds only the seven basic fields copied here, plus the node and network
    ''' identifiers the constructor takes.
    ''' </summary>
    Friend Function Convert_STORAGEV1_to_ROOTV3(ByRef RS As clsZWaveRootSTORAGE) As clsZWaveRoot_3dot0
        If RS Is Nothing Then Return Nothing
        Dim ZWR As clsZWaveRoot_3dot0 = Nothing
        Try
            ZWR = New clsZWaveRoot_3dot0(RS.NodeID, RS.HomeIDRaw)
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZWR in Convert V1 storage to ROOT V3: " & ex.Message)
            Return Nothing
        End Try
        Try
            ZWR.BasicType = RS.BasicType
            ZWR.Capability = RS.Capability
            ZWR.Exists = RS.Exists
            ZWR.GenericType = RS.GenericType
            ZWR.Reserved = RS.Reserved
            ZWR.Security = RS.Security
            ZWR.SpecificType = RS.SpecificType
            'Nothing else is in the RootV1 or the StorageV1
            Return ZWR
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error populating ZWR in Convert V1 storage to ROOT V3: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Flattens V3 device data into a named key/value store, returning Nothing for a Nothing input
    ''' or any exception and logging the last key written. Enum values are stored as plain numbers:
    ''' CommandClass as Byte, the relationship as Int32 under the key "Relationship", and the sensor
    ''' type arrays as byte arrays.
    ''' </summary>
    Friend Function Convert_DATA_to_DBStore(ByRef ZD As clsZWaveDataV3dot0) As Database_Storage.clsDBStore
        If ZD Is Nothing Then Return Nothing
        Dim s As New Database_Storage.clsDBStore
        Dim sName As String = ""
        Try
            sName = "AdditionalDisplayData" : s.AddNamed(sName, ZD.AdditionalDisplayData)
            sName = "Alarm_Types" : s.AddNamed(sName, ZD.Alarm_Types)
            sName = "CCBasic" : s.AddNamed(sName, ZD.CCBasic)
            sName = "ccs_Scale" : s.AddNamed(sName, ZD.ccs_Scale)
            sName = "ccs_SubType" : s.AddNamed(sName, ZD.ccs_SubType)
            sName = "ccs_Type" : s.AddNamed(sName, ZD.ccs_Type)
            sName = "Climate_Control_Setback" : s.AddNamed(sName, ZD.Climate_Control_Setback)
            sName = "CommandClass" : s.AddNamed(sName, Convert.ToByte(ZD.CommandClass))
            sName = "CommandClass_Instance" : s.AddNamed(sName, ZD.CommandClass_Instance)
            sName = "CommandClass_Version" : s.AddNamed(sName, ZD.CommandClass_Version)
            sName = "DimmingDuration" : s.AddNamed(sName, ZD.DimmingDuration)
            sName = "Door_Lock_Logging_Max_Records" : s.AddNamed(sName, ZD.Door_Lock_Logging_Max_Records)
            sName = "dvRef" : s.AddNamed(sName, ZD.dvRef)
            sName = "GotCCVersion" : s.AddNamed(sName, ZD.GotCCVersion)
            sName = "HomeID" : s.AddNamed(sName, ZD.HomeID)
            sName = "HomeIDRaw" : s.AddNamed(sName, ZD.HomeIDRaw)
            sName = "LevelChangeDecrease" : s.AddNamed(sName, ZD.LevelChangeDecrease)
            sName = "LevelChangeIgnoreStart" : s.AddNamed(sName, ZD.LevelChangeIgnoreStart)
            sName = "LevelChangeStart" : s.AddNamed(sName, ZD.LevelChangeStart)
            sName = "LevelChangeStartLevel" : s.AddNamed(sName, ZD.LevelChangeStartLevel)
            sName = "LevelChangeStartLevelOption50" : s.AddNamed(sName, ZD.LevelChangeStartLevelOption50)
            sName = "Meter_Energy_Rate" : s.AddNamed(sName, ZD.Meter_Energy_Rate)
            sName = "Meter_Support_Obj" : s.AddNamed(sName, ZD.Meter_Support_Obj)
            sName = "Relationship" : s.AddNamed(sName, Convert.ToInt32(ZD.mvRelate))
            sName = "Notification_Event_Types" : s.AddNamed(sName, ZD.Notification_Event_Types) 'Note: Can be CCV3/4 or CCV5
            sName = "Poll_Failures" : s.AddNamed(sName, ZD.Poll_Failures)
            sName = "PollChanges" : s.AddNamed(sName, ZD.PollChanges)
            sName = "PollCounter" : s.AddNamed(sName, ZD.PollCounter)
            sName = "PollRate" : s.AddNamed(sName, ZD.PollRate)
            sName = "RootNodeID" : s.AddNamed(sName, ZD.RootNodeID)
            sName = "ScaleSet" : s.AddNamed(sName, ZD.ScaleSet)
            sName = "ScaleText" : s.AddNamed(sName, ZD.ScaleText)
            sName = "Scene" : s.AddNamed(sName, ZD.Scene)
            sName = "Scene_Button" : s.AddNamed(sName, ZD.Scene_Button)
            sName = "SceneName" : s.AddNamed(sName, ZD.SceneName)

            Dim ItemData() As Byte = Nothing
            Dim LitemData As New List(Of Byte)
            ' Each sensor alarm type is narrowed to one byte, so types [1, 5] are stored as bytes
            ' {1, 5}. A Nothing or empty array stores Nothing. A value above 255 raises an
            ' exception in Convert.ToByte and aborts the whole conversion.
            If ZD.Sensor_Alarm_Types IsNot Nothing AndAlso ZD.Sensor_Alarm_Types.Length > 0 Then
                For Each e As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES In ZD.Sensor_Alarm_Types
                    LitemData.Add(Convert.ToByte(e))
                Next
                ItemData = LitemData.ToArray
            End If
            sName = "Sensor_Alarm_Types" : s.AddNamed(sName, ItemData)


            ' The buffer and list are reset so that the multilevel array can't carry over the
            ' alarm bytes when it is Nothing or empty.
            ItemData = Nothing : LitemData.Clear()
            If ZD.Sensor_Multilevel_Types IsNot Nothing AndAlso ZD.Sensor_Multilevel_Types.Length > 0 Then
                For Each e As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type In ZD.Sensor_Multilevel_Types
                    LitemData.Add(Convert.ToByte(e))
                Next
                ItemData = LitemData.ToArray
            End If
            sName = "Sensor_Multilevel_Types" : s.AddNamed(sName, ItemData)

            sName = "Support_Byte" : s.AddNamed(sName, ZD.Support_Byte)
            sName = "Support_UShort" : s.AddNamed(sName, ZD.Support_UShort)
            sName = "User_Codes_Count" : s.AddNamed(sName, ZD.User_Codes_Count)
            Return s
        Catch ex As Exception
            Util.LogError("Exception moving Z-Wave data into database storage object (Last field=" & sName & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds V3 device data from a key/value store. RootNodeID, HomeIDRaw and dvRef are required
    ''' because the root and data constructors need them, and a failed read returns Nothing. The
    ''' remaining keys are applied case-insensitively, and any failed cast outside the separately
    ''' guarded cases returns Nothing and logs the last key.
    ''' </summary>
    Friend Function Convert_DBStorage_to_DATA(ByRef DBS As Database_Storage.clsDBStore) As clsZWaveDataV3dot0
        If DBS Is Nothing Then Return Nothing
        Dim ZD As clsZWaveDataV3dot0 = Nothing
        Dim ZWR As clsZWaveRoot_3dot0 = Nothing
        Dim nNodeID As Byte
        Dim bHomeIDRaw() As Byte
        Dim nRef As Integer
        Try
            nNodeID = CType(DBS.GetNamed("RootNodeID"), Byte)
        Catch ex As Exception
            Util.LogDebug("Failed to read the Node ID from the clsDBStore object.")
            Return Nothing
        End Try
        Try
            bHomeIDRaw = CType(DBS.GetNamed("HomeIDRaw"), Byte())
        Catch ex As Exception
            Util.LogDebug("Failed to read the raw HomeID from the clsDBStore object.")
            Return Nothing
        End Try
        Try
            nRef = CType(DBS.GetNamed("dvRef"), Integer)
        Catch ex As Exception
            Util.LogDebug("Failed to read the device reference ID from the clsDBStore object.")
            Return Nothing
        End Try
        Try
            ZWR = New clsZWaveRoot_3dot0(nNodeID, bHomeIDRaw)
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZR in Convert DBStore to DATA: " & ex.Message)
            ZWR = Nothing
        End Try
        If ZWR Is Nothing Then Return Nothing
        Try
            ZD = New clsZWaveDataV3dot0(ZWR, nRef)
        Catch ex As Exception
            Util.LogDebug("Failed to create ZD (data) in Convert DBStore to DATA: " & ex.Message)
        End Try
        If ZD Is Nothing Then Return Nothing
        Try
            ' ccs_Type has no case in the loop below and is set only here, before the loop. The
            ' Notification_Event_Types case uses it as an index, and the store's key order isn't
            ' fixed.
            ZD.ccs_Type = CType(DBS.GetNamed("ccs_Type"), Byte)
        Catch ex As Exception
        End Try
        Dim sKey As String = ""
        Try
            For Each sNamed As String In DBS.GetNamedKeys
                sKey = sNamed
                Select Case sKey.Trim.ToLower
                    Case "AdditionalDisplayData".ToLower : ZD.AdditionalDisplayData = CType(DBS.GetNamed(sNamed.Trim), String())
                    Case "Alarm_Types".ToLower : ZD.Alarm_Types = CType(DBS.GetNamed(sNamed.Trim), ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE())
                    Case "CCBasic".ToLower : ZD.CCBasic = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "ccs_Scale".ToLower : ZD.ccs_Scale = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "ccs_SubType".ToLower : ZD.ccs_SubType = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "Climate_Control_Setback".ToLower : ZD.Climate_Control_Setback = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "CommandClass".ToLower : ZD.CommandClass = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "CommandClass_Instance".ToLower : ZD.CommandClass_Instance = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "CommandClass_Version".ToLower : ZD.CommandClass_Version = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "DimmingDuration".ToLower : ZD.DimmingDuration = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "Door_Lock_Logging_Max_Records".ToLower : ZD.Door_Lock_Logging_Max_Records = CType(DBS.GetNamed(sNamed.Trim), Int16)
                    Case "GotCCVersion".ToLower : ZD.GotCCVersion = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "LevelChangeDecrease".ToLower : ZD.LevelChangeDecrease = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "LevelChangeIgnoreStart".ToLower : ZD.LevelChangeIgnoreStart = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "LevelChangeStart".ToLower : ZD.LevelChangeStart = CType(DBS.GetNamed(sNamed.Trim), Date)
                    Case "LevelChangeStartLevel".ToLower : ZD.LevelChangeStartLevel = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "LevelChangeStartLevelOption50".ToLower : ZD.LevelChangeStartLevelOption50 = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "Meter_Energy_Rate".ToLower : ZD.Meter_Energy_Rate = CType(DBS.GetNamed(sNamed.Trim), Single)
                    Case "Meter_Support_Obj".ToLower
                        Try
                            ZD.Meter_Support_Obj = CType(DBS.GetNamed(sNamed.Trim), clsMETER_SUPPORTED)
                        Catch ex As Exception
                            Util.LogError("DEBUG: Meter_Support_Obj=" & ex.Message)
                        End Try
                    ' The stored "Relationship" number is written to RelationshipNoHS, the
                    ' counterpart of the mvRelate value saved by Convert_DATA_to_DBStore.
                    Case "Relationship".ToLower : ZD.RelationshipNoHS = CType(DBS.GetNamed(sNamed.Trim), HomeSeerAPI.Enums.eRelationship)
                    Case "Notification_Event_Types".ToLower
                        Dim nl As List(Of Byte) = CType(DBS.GetNamed(sNamed.Trim), List(Of Byte))
                        If nl IsNot Nothing AndAlso nl.Count > 0 Then
                            ' The stored byte list is turned into a notification type array and
                            ' stored through the data object's default indexer, keyed by this
                            ' device's ccs_Type.
                            Dim ni() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = CType(nl.ToArray, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE())
                            ZD(CType(ZD.ccs_Type, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = ni
                        End If
                    Case "Poll_Failures".ToLower : ZD.Poll_Failures = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "PollChanges".ToLower : ZD.PollChanges = CType(DBS.GetNamed(sNamed.Trim), List(Of Class_NoObfuscation.PollChange))
                    Case "PollCounter".ToLower : ZD.PollCounter = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "PollRate".ToLower : ZD.PollRate = CType(DBS.GetNamed(sNamed.Trim), Integer)
                    Case "ScaleSet".ToLower : ZD.ScaleSet = CType(DBS.GetNamed(sNamed.Trim), Boolean)
                    Case "ScaleText".ToLower : ZD.ScaleText = CType(DBS.GetNamed(sNamed.Trim), String)
                    Case "Scene".ToLower
                        Try
                            ZD.Scene = CType(DBS.GetNamed(sNamed.Trim), clsZWScene)
                        Catch ex As Exception
                            Util.LogError("DEBUG: Scene=" & ex.Message)
                        End Try
                    Case "Scene_Button".ToLower : ZD.Scene_Button = CType(DBS.GetNamed(sNamed.Trim), Byte)
                    Case "SceneName".ToLower : ZD.SceneName = CType(DBS.GetNamed(sNamed.Trim), String)
                    ' The stored bytes become sensor alarm types one by one, the reverse of the
                    ' save. A failure is logged with a DEBUG prefix and the loop goes on to the
                    ' next key.
                    Case "Sensor_Alarm_Types".ToLower
                        Try
                            Dim bI() As Byte = CType(DBS.GetNamed(sNamed.Trim), Byte())
                            Dim ZB As New List(Of ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES)
                            Dim z As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
                            For Each b1 As Byte In bI
                                z = CType(b1, ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES)
                                ZB.Add(z)
                            Next
                            ZD.Sensor_Alarm_Types = ZB.ToArray
                        Catch ex As Exception
                            Util.LogError("DEBUG: Sensor_Alarm_Types: " & ex.Message)
                        End Try
                    Case "Sensor_Multilevel_Types".ToLower
                        Try
                            Dim bI() As Byte = CType(DBS.GetNamed(sNamed.Trim), Byte())
                            Dim ZB As New List(Of ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
                            Dim z As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
                            For Each b1 As Byte In bI
                                z = CType(b1, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type)
                                ZB.Add(z)
                            Next
                            ZD.Sensor_Multilevel_Types = ZB.ToArray
                        Catch ex As Exception
                            Util.LogError("DEBUG: Sensor_Multilevel_Types: " & ex.Message)
                        End Try
                    Case "Support_Byte".ToLower : ZD.Support_Byte = CType(DBS.GetNamed(sNamed.Trim), Byte())
                    Case "Support_UShort".ToLower : ZD.Support_UShort = CType(DBS.GetNamed(sNamed.Trim), UShort())
                    Case "User_Codes_Count".ToLower : ZD.User_Codes_Count = CType(DBS.GetNamed(sNamed.Trim), Integer)
                End Select
            Next
            Return ZD
        Catch ex As Exception
            Util.LogError("Exception converting DBStore to Z-Wave Data object(Last field=" & sKey & "): " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds V3 device data from typed V2 storage. The node and network identifiers go into a new
    ''' root, and the storage fields map across by name, with mvarSomeScale, mvarSomeSubType and
    ''' mvarSomeType becoming ccs_Scale, ccs_SubType and ccs_Type. Any exception returns Nothing.
    ''' </summary>
    Friend Function Convert_STORAGE_to_DATA(ByRef ZDS As clsZWaveDataSTORAGE_2dot0) As clsZWaveDataV3dot0
        If ZDS Is Nothing Then Return Nothing
        Dim ZD As clsZWaveDataV3dot0 = Nothing
        Dim znRoot As clsZWaveRoot_3dot0 = Nothing
        Try
            Try
                znRoot = New clsZWaveRoot_3dot0(ZDS.mvarNodeID, ZDS.HomeIDRaw)
            Catch ex As Exception
                If gDebugLog Then Util.LogDebugDB("Error creating ZR in Convert Storage to DATA: " & ex.Message)
                znRoot = Nothing
            End Try
            If znRoot Is Nothing Then Return Nothing
            ZD = New clsZWaveDataV3dot0(znRoot, ZDS.dvRef)
            ZD.AdditionalDisplayData = ZDS.AdditionalDisplayData
            ZD.Alarm_Types = ZDS.Alarm_Types
            ZD.CCBasic = ZDS.CCBasic
            ZD.Climate_Control_Setback = ZDS.Climate_Control_Setback
            ZD.CommandClass = CType(ZDS.CommandClass, Zensys.ZWave.CommandClasses.Types)
            ZD.CommandClass_Instance = ZDS.CommandClass_Instance
            ZD.CommandClass_Version = ZDS.CommandClass_Version
            ZD.Dirty = ZDS.Dirty
            ZD.Door_Lock_Logging_Max_Records = ZDS.Door_Lock_Logging_Max_Records
            ZD.dvRef = ZDS.dvRef
            ZD.GotCCVersion = ZDS.GotCCVersion
            ZD.LevelChangeDecrease = ZDS.LevelChangeDecrease
            ZD.LevelChangeStart = ZDS.LevelChangeStart
            ZD.LevelChangeStartLevel = ZDS.LevelChangeStartLevel
            ZD.LevelChangeIgnoreStart = ZDS.LevelChangeIgnoreStart
            ZD.DimmingDuration = ZDS.DimmingDuration
            ZD.LevelChangeStartLevelOption50 = ZDS.LevelChangeStartLevelOption50
            ZD.Meter_Energy_Rate = ZDS.Meter_Energy_Rate
            ZD.Meter_Support_Obj = ZDS.Meter_Support_Obj
            ZD.ccs_Scale = ZDS.mvarSomeScale
            ZD.ccs_SubType = ZDS.mvarSomeSubType
            ZD.ccs_Type = ZDS.mvarSomeType
            If ZDS.mvarNotificationEventTypes IsNot Nothing AndAlso ZDS.mvarNotificationEventTypes.Count > 0 Then
                ' Notification event types are stored under the stored type value through the
                ' default indexer, the same as in Convert_DBStorage_to_DATA.
                ZD(CType(ZDS.mvarSomeType, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = ZDS.mvarNotificationEventTypes.ToArray
            End If
            ZD.Poll_Failures = ZDS.Poll_Failures
            ZD.PollChanges = ZDS.PollChanges
            ZD.PollCounter = ZDS.PollCounter
            ZD.PollRate = ZDS.PollRate
            ZD.RelationshipNoHS = ZDS.Relationship
            ZD.ScaleSet = ZDS.ScaleSet
            ZD.ScaleText = ZDS.ScaleText
            ZD.SceneName = ZDS.SceneName
            ZD.Scene = ZDS.Scene
            ZD.Scene_Button = ZDS.Scene_Button
            Dim sensorALarms As New List(Of Byte)
            If ZDS.Sensor_Alarm_Types IsNot Nothing AndAlso ZDS.Sensor_Alarm_Types.Length > 0 Then
                ' Sensor types stored as Integers are narrowed to Byte one by one, so 7 becomes
                ' the byte 7. A value above 255 raises an exception in CType, and the outer catch
                ' returns Nothing.
                For Each sAT As Integer In ZDS.Sensor_Alarm_Types
                    sensorALarms.Add(CType(sAT, Byte))
                Next
                ZD.Sensor_Alarm_Types = CType(sensorALarms.ToArray, ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES())
            End If
            sensorALarms.Clear()
            If ZDS.Sensor_Multilevel_Types IsNot Nothing AndAlso ZDS.Sensor_Multilevel_Types.Length > 0 Then
                For Each sAT As Integer In ZDS.Sensor_Multilevel_Types
                    sensorALarms.Add(CType(sAT, Byte))
                Next
                ZD.Sensor_Multilevel_Types = CType(sensorALarms.ToArray, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type())
            End If
            ZD.Support_Byte = ZDS.Support_Byte
            ZD.Support_UShort = ZDS.Support_UShort
            ZD.User_Codes_Count = ZDS.User_Codes_Count
            Return ZD
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZD in Convert Storage to DATA: " & ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds V2.2 device data from V1 storage. Unlike the V3 path, node-level fields such as
    ''' manufacturer, neighbor, version and wake-up data sit on the data object itself. A failed
    ''' association copy is only logged, while any other exception returns Nothing.
    ''' </summary>
    Friend Function Convert_STORAGEV1_to_DATAV2dot2(ByRef ZDS As clsZWaveDataSTORAGE) As clsZWaveDataV2dot2
        If ZDS Is Nothing Then Return Nothing
        Dim ZD As clsZWaveDataV2dot2 = Nothing
        Dim znRoot As clsZWaveRoot = Nothing
        Try
            Try
                znRoot = New clsZWaveRoot(ZDS.mvarNodeID, ZDS.HomeIDRaw)
            Catch ex As Exception
                If gDebugLog Then Util.LogDebugDB("Error creating ZR in Convert Storage to DATA: " & ex.Message)
                znRoot = Nothing
            End Try
            If znRoot Is Nothing Then Return Nothing
            ZD = New clsZWaveDataV2dot2(znRoot, ZDS.dvRef)
            ZD.AdditionalDisplayData = ZDS.AdditionalDisplayData
            ZD.Alarm_Types = ZDS.Alarm_Types
            Try
                ZD.Associations = ZDS.Associations
            Catch ex As Exception
                Util.LogDebug("Association information lost converting StorageV1 to DataV2.2 for " & Util.DeviceName(ZDS.dvRef))
            End Try
            ZD.CCBasic = ZDS.CCBasic
            ZD.Climate_Control_Setback = ZDS.Climate_Control_Setback
            ZD.CommandClass = CType(ZDS.CommandClass, Zensys.ZWave.CommandClasses.Types)
            ZD.CommandClass_Instance = ZDS.CommandClass_Instance
            ZD.CommandClass_Version = ZDS.CommandClass_Version
            ZD.Dirty = ZDS.Dirty
            ZD.Door_Lock_Logging_Max_Records = ZDS.Door_Lock_Logging_Max_Records
            ZD.dvRef = ZDS.dvRef
            ZD.GotCCVersion = ZDS.GotCCVersion
            ZD.IgnorantNonListener = ZDS.IgnorantNonListener
            ZD.LevelChangeDecrease = ZDS.LevelChangeDecrease
            ZD.LevelChangeStart = ZDS.LevelChangeStart
            ZD.LevelChangeStartLevel = ZDS.LevelChangeStartLevel
            ZD.LevelChangeIgnoreStart = ZDS.LevelChangeIgnoreStart
            ZD.DimmingDuration = ZDS.DimmingDuration
            ZD.LevelChangeStartLevelOption50 = ZDS.LevelChangeStartLevelOption50
            ZD.Manufacturer_ID = ZDS.Manufacturer_ID
            ZD.Manufacturer_Prod_ID = ZDS.Manufacturer_Prod_ID
            ZD.Manufacturer_Prod_Type = ZDS.Manufacturer_Prod_Type
            ZD.Meter_Energy_Rate = ZDS.Meter_Energy_Rate
            ZD.Meter_Support_Obj = ZDS.Meter_Support_Obj
            ' The multi-channel list is always created, so it is empty, not Nothing, when storage
            ' has no endpoints.
            ZD.Multi_Channel_Endpoint_Caps = New List(Of Class_NoObfuscation.MCPacket)
            If ZDS.Multi_Channel_Endpoint_Caps IsNot Nothing AndAlso ZDS.Multi_Channel_Endpoint_Caps.Count > 0 Then
                Dim mc As New Class_NoObfuscation.MCPacket
                For Each mc1 As Class_NoObfuscation.MCPacketSTORAGE In ZDS.Multi_Channel_Endpoint_Caps
                    mc.CC = New List(Of Zensys.ZWave.CommandClasses.Types)
                    For Each cc As Byte In mc1.CC
                        mc.CC.Add(cc)
                    Next
                    mc.EP = mc1.EP
                    mc.Generic = mc1.Generic
                    mc.Specific = mc1.Specific
                    ZD.Multi_Channel_Endpoint_Caps.Add(mc)
                Next
            End If
            ZD.Multi_Instance_Info = New Class_NoObfuscation.MIPacket
            ZD.Multi_Instance_Info.MICC = ZDS.Multi_Instance_Info.MICC
            ZD.Multi_Instance_Info.MICCCount = ZDS.Multi_Instance_Info.MICCCount
            ZD.ccs_Scale = ZDS.mvarSomeScale
            ZD.ccs_SubType = ZDS.mvarSomeSubType
            ZD.ccs_Type = ZDS.mvarSomeType
            ZD.Neighbor_Info = ZDS.Neighbor_Info
            ZD.Neighbor_Info_Updated = ZDS.Neighbor_Info_Updated
            ZD.Node_Location_Retrieved = ZDS.Node_Location_Retrieved
            ZD.Node_Name_Retrieved = ZDS.Node_Name_Retrieved
            ZD.Node_Version = ZDS.Node_Version
            If ZDS.mvarNotificationEventTypes IsNot Nothing AndAlso ZDS.mvarNotificationEventTypes.Count > 0 Then
                ZD(CType(ZDS.mvarSomeType, ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE)) = ZDS.mvarNotificationEventTypes.ToArray
            End If
            ZD.Poll_Failures = ZDS.Poll_Failures
            ZD.PollChanges = ZDS.PollChanges
            ZD.PollCounter = ZDS.PollCounter
            ZD.PollRate = ZDS.PollRate
            ZD.Relationship = ZDS.Relationship
            ZD.ScaleSet = ZDS.ScaleSet
            ZD.ScaleText = ZDS.ScaleText
            ZD.SceneName = ZDS.SceneName
            ZD.Scene = ZDS.Scene
            ZD.Scene_Button = ZDS.Scene_Button
            ZD.SecuritySchemeDone = ZDS.SecuritySchemeDone
            Dim sensorALarms As New List(Of Byte)
            If ZDS.Sensor_Alarm_Types IsNot Nothing AndAlso ZDS.Sensor_Alarm_Types.Length > 0 Then
                For Each sAT As Integer In ZDS.Sensor_Alarm_Types
                    sensorALarms.Add(CType(sAT, Byte))
                Next
                ZD.Sensor_Alarm_Types = CType(sensorALarms.ToArray, ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES())
            End If
            sensorALarms.Clear()
            If ZDS.Sensor_Multilevel_Types IsNot Nothing AndAlso ZDS.Sensor_Multilevel_Types.Length > 0 Then
                For Each sAT As Integer In ZDS.Sensor_Multilevel_Types
                    sensorALarms.Add(CType(sAT, Byte))
                Next
                ZD.Sensor_Multilevel_Types = CType(sensorALarms.ToArray, ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type())
            End If
            ZD.Set_Remote_Interface = ZDS.Set_Remote_Interface
            ZD.SimpleAVSeqNumber = ZDS.SimpleAVSeqNumber
            ZD.Support_Byte = ZDS.Support_Byte
            ZD.Support_UShort = ZDS.Support_UShort
            ZD.User_Codes_Count = ZDS.User_Codes_Count
            ZD.WakeUp_Support = ZDS.WakeUp_Support
            ' The wake-up queue is rebuilt only when the data object's PARENT property is True,
            ' and each non-empty stored entry that deserializes is enqueued in order.
            If ZD.PARENT Then
                ZD.WakeUp_CQ = New Queue
                If ZDS.WakeUp_CQ_Storage IsNot Nothing AndAlso ZDS.WakeUp_CQ_Storage.Count > 0 Then
                    Dim BA() As Byte = Nothing
                    Dim wui As clsWakeUp_Queue_Item = Nothing
                    For Each BA In ZDS.WakeUp_CQ_Storage
                        If BA Is Nothing Then Continue For
                        If BA.Length < 1 Then Continue For
                        wui = New clsWakeUp_Queue_Item
                        Try
                            If Util.DeSerializeObject(BA, wui, "[Convert StorageV1 to DataV22, Wake-Up Queue]", False) Then
                                ZD.WakeUp_CQ.Enqueue(wui)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
            Return ZD
        Catch ex As Exception
            If gDebugLog Then Util.LogDebugDB("Error creating ZD in Convert Storage to DATA: " & ex.Message)
            Return Nothing
        End Try
    End Function
    ' --------------------------------------------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------------------------------------------
    ' --------------------------------------------------------------------------------------------------------------------------------

    Friend Function LoadConfig(filename As String) As Boolean
        ' LoadConfig uses a Do loop as a retry block: each failure leaves with Exit Do and bRetVal
        ' False. Only the backup-restore path uses Continue Do, retrying with the restored copy.
        ' nReason counts passes, and a fifth unreadable version gives up, so at most four restores
        ' are tried. A missing file, a name without .db, a version above 20140824, or a failed
        ' network creation also end the load with False.
        Dim sFilename As String = ""
        Dim nReason As Integer = 0
        Dim bRetVal As Boolean
        Dim bReloadOk As Boolean = True
        Dim bNeedSave As Boolean = False
        Dim LogicN As Short
        Dim sHomeID As String = ""
        Dim bHomeID(3) As Byte
        Dim ZN1 As clsZWNetwork_V3dot0 = Nothing
        Dim sThisSub As String = "Load Config"
        ' A relative name is placed under gExePath\Config. On Linux a name is relative unless it
        ' starts with a slash or backslash; elsewhere unless it contains ":\". Example:
        ' "Z-Wave.db" becomes gExePath\Config\Z-Wave.db.
        If IsLinux Then
            'If filename Does NOT start with a "/" (it's a relative path, then add the config path, otherwise leave it alone)
            If Not filename.StartsWith("/") And Not filename.StartsWith("\") Then filename = gExePath & "\Config\" & filename
        Else
            If Not filename.Contains(":\") Then filename = gExePath & "\Config\" & filename
        End If
        Do
            nReason += 1
            ' DBLoaded is cleared at the start of every pass, so SaveConfigDBReal refuses to write
            ' while the model is being rebuilt.
            DBLoaded = False
            bRetVal = False
            If HSDB Is Nothing Then HSDB = New ZWDatabase
            Dim sDBRestore As String = ""

            Try
                sFilename = filename.Trim
                If sFilename.ToUpper.EndsWith(".DB") Then
                    If System.IO.File.Exists(Util.FixPath(sFilename)) = False Then
                        Util.LogWarning("Cannot load configuration, file is missing: " & Util.FixPath(sFilename) & " (File will be created)")
                        bRetVal = False
                        Exit Do
                    Else
                        ' HSDB, the global filename and the INI setting all switch to the file
                        ' being opened, so a restored copy becomes the active configuration.
                        HSDB.SetDB(Util.FixPath(sFilename))
                        gConfigFilename = Util.FixPath(sFilename)
                        Util.SaveINISetting("Settings", "gConfigFilename2", gConfigFilename)
                    End If
                Else
                    Util.LogError("LoadConfig was passed a filename that does not appear to have a DB extension: " & filename)
                    bRetVal = False
                    Exit Do
                End If

            Catch ex As Exception
                Util.LogError("LoadConfigDB Exception error accessing configuration database: " & ex.Message)
                bRetVal = False
                Exit Do
            End Try
            'Get updated values and setup global (and database type) values
            Dim bReturnFailed As Boolean = False
            DBVersion_from_DB = HSDB.GetDBVersion(bReturnFailed)
            If bReturnFailed Then
                Util.LogError("Failed to get version information from configuration database (invalid database), data NOT loaded.")
                bRetVal = False
                Exit Do
            End If
            ' A version below 1 counts as unreadable. The newest slot in the Backup folder is
            ' copied next to the config as <name>_Restored.db, replacing any earlier restore, and
            ' the loop retries with that file. Example: ...\Config\Z-Wave.db restores to
            ' ...\Config\Z-Wave_Restored.db.
            If DBVersion_from_DB < 1 Then
                Util.LogError("Failed to get version information from configuration database, data NOT loaded.")
                If nReason > 4 Then
                    Util.LogError("There have been too many attempts to open a restored database - the Z-Wave plug-in is giving up.")
                    bRetVal = False
                    Exit Do
                End If
                Dim sPath As String = ""
                Dim sFile As String = ""
                ' GetRestoreFileName fills sPath with the folder and a trailing separator, and
                ' sFile with the base name without ".db". Both are used to build the restore name.
                sDBRestore = Database_Utils.GetRestoreFileName(gConfigFilename, sPath, sFile)
                If Not String.IsNullOrEmpty(sDBRestore) And Not String.IsNullOrEmpty(sFile) Then
                    If System.IO.File.Exists(Util.FixPath(sDBRestore)) Then
                        Util.LogWarning("Restoring backup Z-Wave database from " & sDBRestore)
                        Dim sNameNew As String = sPath & sFile & "_Restored.db"
                        If System.IO.File.Exists(Util.FixPath(sNameNew)) Then
                            Try
                                System.IO.File.Delete(Util.FixPath(sNameNew))
                            Catch ex As Exception
                                Util.LogError("The file to restore the Z-Wave database to (" & sNameNew & ") already exists and failed to be deleted.")
                                bRetVal = False
                                Exit Do
                            End Try
                        End If
                        Try
                            System.IO.File.Copy(Util.FixPath(sDBRestore), Util.FixPath(sNameNew))
                        Catch ex As Exception
                            Util.LogError("Attempted to restore Z-Wave database file " & sDBRestore & " to " & sNameNew)
                            Util.LogError("Error (cont) The file operation failed, unable to use a restored Z-Wave database.")
                            bRetVal = False
                            Exit Do
                        End Try
                        filename = sNameNew
                        Continue Do
                    Else
                        Util.LogError("(1) The Z-Wave database failed to open and a suitable backup database was not found.")
                        bRetVal = False
                        Exit Do
                    End If
                Else
                    Util.LogError("(2) The Z-Wave database failed to open and a suitable backup database was not found.")
                    bRetVal = False
                    Exit Do
                End If
            End If
            ' A version below 20140824 is still loaded, but first the file is copied to
            ' <name>_Ver_<version>.db unless that copy already exists. bNeedSave then makes
            ' Reload_Database(True) rewrite the data at the end. Example: Z-Wave.db at version 5
            ' is copied to Z-Wave_Ver_5.db.
            If DBVersion_from_DB < 20140824 Then
                bNeedSave = True
                Util.LogWarning("The Z-Wave configuration database is an older version.")
                Util.LogWarning("The current Z-Wave database will be copied to a backup name and a new database will be created under the current database name.")
                sFilename = filename.Trim
                If System.IO.File.Exists(Util.FixPath(sFilename)) = False Then
                    bRetVal = False
                    Exit Do
                End If
                Try
                    ' Dropping three characters removes ".db", which the earlier extension check
                    ' guarantees is there.
                    Dim sFileNew As String = sFilename.Trim.Substring(0, sFilename.Trim.Length - 3)
                    sFileNew = sFileNew & "_Ver_" & DBVersion_from_DB.ToString & ".db"
                    If System.IO.File.Exists(Util.FixPath(sFileNew)) = False Then
                        Try
                            System.IO.File.Copy(Util.FixPath(sFilename), Util.FixPath(sFileNew))
                            ' A half-second pause follows the copy before the database is set
                            ' again.
                            Util.DoWait(500)
                        Catch ex As Exception
                            Util.LogError("Could not make a file system copy of the old database as a backup - loading will not continue, exception=" & ex.Message)
                            bRetVal = False
                            Exit Do
                        End Try
                    End If
                Catch ex As Exception
                    Util.LogError("Failed setting up for a file system copy of the old database as a backup - loading will not continue, exception=" & ex.Message)
                    bRetVal = False
                    Exit Do
                End Try
                HSDB.SetDB(Util.FixPath(sFilename))
                gConfigFilename = Util.FixPath(sFilename)
                Util.SaveINISetting("Settings", "gConfigFilename2", gConfigFilename)
            End If
            ' A database newer than 20140824 is refused, since the loader only knows layouts up to
            ' that version.
            If DBVersion_from_DB > 20140824 Then
                Util.LogError("You cannot use a newer version of the Z-Wave database with this version of this software.")
                Util.LogError("Your Z-Wave database is newer than what this version of the plug-in expected.")
                Util.LogError("Your Z-Wave database is version " & DBVersion_from_DB.ToString & " and this version of this program expected " & (20140824).ToString)
                bRetVal = False
                Exit Do
            End If


' For each stored network, the existing in-memory network with the same HomeID is used, or it is
' added, or a fresh one is created from the raw HomeID. Then the per-node tables for ids 1 to 233
' are copied across. A network that can't be found or created is skipped.
ZW_Networks_Data:
            Dim objZWNet As clsZWNetwork_V3dot0 = Nothing
            Try
                Dim LZWN As List(Of clsZWNetwork_V3dot0) = HSDB.GetZWNetworks
                If LZWN IsNot Nothing Then
                    If LZWN.Count > 0 Then 'there is some data returned here in LZWN
                        Util.LogInfo("Loading Z-Wave Network Objects...")
                        LogicN = 0
                        For Each ZWN As clsZWNetwork_V3dot0 In LZWN
                            If ZWN Is Nothing Then Continue For
                            objZWNet = Nothing
                            Try
                                objZWNet = DM.Network_Get_30(ZWN.HomeID)
                            Catch ex As Exception
                                objZWNet = Nothing
                            End Try
                            If objZWNet Is Nothing Then
                                If DM.Network_Add(ZWN) Then
                                    Try
                                        objZWNet = DM.Network_Get_30(ZWN.HomeID)
                                    Catch ex As Exception
                                        objZWNet = Nothing
                                    End Try
                                End If
                            End If
                            If objZWNet Is Nothing Then
                                If ValidHomeID(ZWN.HomeIDRaw) Then
                                    Try
                                        DM.Network_Add_New(ZWN.HomeIDRaw)
                                        objZWNet = DM.Network_Get_30(ZWN.HomeID)
                                    Catch ex As Exception
                                        objZWNet = Nothing
                                    End Try
                                End If
                            End If
                            If objZWNet Is Nothing = False Then
                                Try
                                    ' SkipSave is raised during the bulk copy and lowered
                                    ' afterwards, so that the copy itself isn't written back.
                                    objZWNet.SkipSave = True
                                    For nZ As Byte = 1 To 233
                                        objZWNet.Item(nZ) = ZWN.Item(nZ)
                                        objZWNet.Multi_Channel(nZ) = ZWN.Multi_Channel(nZ)
                                        objZWNet.Multi_Channel_Endpoints(nZ) = ZWN.Multi_Channel_Endpoints(nZ)
                                        objZWNet.Classes_Present(nZ) = ZWN.Classes_Present(nZ)
                                        objZWNet.Secure_Classes_Present(nZ) = ZWN.Secure_Classes_Present(nZ)
                                        objZWNet.Classes_Supported(nZ) = ZWN.Classes_Supported(nZ)
                                        objZWNet.Classes_Supported_Secure(nZ) = ZWN.Classes_Supported_Secure(nZ)
                                        objZWNet.Classes_Controlled(nZ) = ZWN.Classes_Controlled(nZ)
                                        objZWNet.Classes_Controlled_Secure(nZ) = ZWN.Classes_Controlled_Secure(nZ)
                                        Try
                                            ' Each node's command-class version list is copied
                                            ' into a new list, so the live network doesn't keep
                                            ' the list object from the loaded network.
                                            If ZWN.mvarCCVer(nZ) IsNot Nothing Then
                                                objZWNet.mvarCCVer(nZ) = New List(Of Class_NoObfuscation.strCCVer)
                                                For Each cv1 As Class_NoObfuscation.strCCVer In ZWN.mvarCCVer(nZ)
                                                    objZWNet.mvarCCVer(nZ).Add(cv1)
                                                Next
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        If ZWN.ZWRoot(nZ) IsNot Nothing Then
                                            Try
                                                objZWNet.ZWRoot(nZ) = ZWN.ZWRoot(nZ)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Next
                                    objZWNet.SkipSave = False

                                    LogicN += 1
                                    Continue For
                                Catch ex As Exception
                                    Continue For
                                End Try
                            End If
                            Continue For
                        Next
                        Util.LogInfo(LogicN.ToString & " total Z-Wave Network Objects loaded.")
                    End If
                End If
            Catch ex As Exception
                Util.LogError(sThisSub & " Exception error loading Z-Wave Networks: " & ex.Message)
                bRetVal = False
                Exit Do
            End Try
' Device data is loaded next. After the read, every id HSDB.ToDelete holds is deleted one at a
' time and the list is cleared, with individual failures ignored.
ZW_Devices_Data:
            LogicN = 0
            Dim ZD1 As clsZWaveDataV3dot0 = Nothing
            Dim bNetworkModified As Boolean = False
            Try
                Dim LZWD As List(Of clsZWaveDataV3dot0) = HSDB.GetZWDatas("*")
                Try
                    If HSDB.ToDelete IsNot Nothing AndAlso HSDB.ToDelete.Count > 0 Then
                        For Each nD As Integer In HSDB.ToDelete
                            Try
                                HSDB.DeleteZWData(nD)
                            Catch ex As Exception
                            End Try
                        Next
                        HSDB.ToDelete.Clear()
                    End If
                Catch ex As Exception
                End Try
                If LZWD IsNot Nothing Then
                    If LZWD.Count > 0 Then 'there is some data returned here in LZWD
                        Util.LogInfo("Loading Z-Wave Data Objects...")
                        ' Data is grouped by HomeID, trimmed and upper-cased, in a SortedList, so
                        ' networks are processed in key order and each network is looked up once.
                        Dim SList As New SortedList
                        For Each ZD1 In LZWD
                            If ZD1 Is Nothing Then Continue For
                            If SList.ContainsKey(ZD1.HomeID.Trim.ToUpper) Then
                                Dim lD As List(Of clsZWaveDataV3dot0) = CType(SList(ZD1.HomeID.Trim.ToUpper), List(Of clsZWaveDataV3dot0))
                                If lD Is Nothing Then lD = New List(Of clsZWaveDataV3dot0)
                                lD.Add(ZD1)
                                SList.Item(ZD1.HomeID.Trim.ToUpper) = lD
                            Else
                                Dim lD As New List(Of clsZWaveDataV3dot0)
                                lD.Add(ZD1)
                                SList.Add(ZD1.HomeID.Trim.ToUpper, lD)
                            End If
                        Next
                        Dim dvDev As clsZWaveDevice = Nothing
                        If Not SList Is Nothing Then
                            Util.LogInfo(SList.Count.ToString & " Networks were restored from the data in the database... Building data connections.")
                        End If
                        For nL As Integer = 0 To SList.Count - 1
                            Dim lData As List(Of clsZWaveDataV3dot0) = CType(SList.GetByIndex(nL), List(Of clsZWaveDataV3dot0))
                            If lData Is Nothing Then Continue For
                            If lData.Count < 1 Then Continue For
                            sHomeID = lData(0).HomeID
                            bHomeID = lData(0).HomeIDRaw
                            Util.LogInfo("Network " & sHomeID & " has " & lData.Count.ToString & " device data elements.")
                            If sHomeID Is Nothing Then Continue For
                            If String.IsNullOrEmpty(sHomeID.Trim) Then Continue For
                            If bHomeID Is Nothing Then Continue For
                            If bHomeID.Length <> 4 Then Continue For
                            If bHomeID(0) = 0 AndAlso bHomeID(1) = 0 AndAlso bHomeID(2) = 0 AndAlso bHomeID(3) = 0 Then Continue For
                            ZN1 = Nothing
                            Try
                                ZN1 = DM.Network_Get(bHomeID)
                            Catch ex As Exception
                                ZN1 = Nothing
                            End Try
                            ' A missing network is created from the raw HomeID and marked as
                            ' modified. If it still can't be found, the whole load ends with
                            ' False.
                            If ZN1 Is Nothing Then
                                DM.Network_Add_New(bHomeID)
                                bNetworkModified = True
                            End If
                            ZN1 = Nothing
                            Try
                                ZN1 = DM.Network_Get(bHomeID)
                            Catch ex As Exception
                                ZN1 = Nothing
                            End Try
                            If ZN1 Is Nothing Then
                                Util.LogError("Error, failed to create a Z-Wave network from HomeID " & sHomeID & " (" & ZWaveAPI.Debug_Frame(bHomeID) & ")")
                                bRetVal = False
                                Exit Do
                            End If
                            For Each ZWD As clsZWaveDataV3dot0 In lData
                                If ZWD Is Nothing Then Continue For
                                If ZWD.dvRef < 1 Then Continue For
                                Try
                                    ' The data object is registered under its device reference
                                    ' through DM's default indexer before the device object is
                                    ' built. An exception there is ignored.
                                    DM(ZWD.dvRef) = ZWD
                                Catch ex As Exception
                                End Try
                                Try
                                    dvDev = New clsZWaveDevice(bHomeID, ZWD.RootNodeID, ZWD.dvRef)
                                Catch ex As Exception
                                    Util.LogError("Exception creating device in LoadConfig: " & ex.Message)
                                    dvDev = Nothing
                                End Try
                                If dvDev IsNot Nothing Then
                                    If dvDev.ZWData Is Nothing Then
                                        If ZWD.RootNodeID > 0 Then
                                            ' Data is attached only when the new device has none
                                            ' and the root node id is above zero. The result of
                                            ' ZWData_Set isn't checked.
                                            If dvDev.ZWData_Set(ZWD) Then
                                            End If
                                        End If
                                    End If
                                    ' A device that can't be added is logged and skipped, and it
                                    ' isn't counted in LogicN.
                                    If Not DM.Device_Add(dvDev) Then
                                        Try
                                            Util.LogError("ERROR: Device from database FAILED being added to the DataManager: " & Util.DeviceName(dvDev) & " (" & Util.IIf(dvDev.PARENT, "PARENT", "CHILD") & "), Node=" & dvDev.Node_ID.ToString & ", Ref=" & dvDev.dvRef.ToString)
                                        Catch ex As Exception
                                            Util.LogError("ERROR: Device from database FAILED being added to the DataManager: " & Util.DeviceName(dvDev) & " (" & Util.IIf(dvDev.PARENT, "PARENT", "CHILD") & ")")
                                        End Try
                                        Continue For
                                    Else
                                        If Not dvDev.ZWData Is Nothing Then
                                            ' Dirty data is queued for a device save right away,
                                            ' and it also marks the networks to be queued for
                                            ' saving after the loop.
                                            If dvDev.ZWData.Dirty Then
                                                DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, dvDev, dvDev.dvRef)
                                                bNetworkModified = True
                                            End If
                                        End If
                                    End If
                                    'Make sure we only poll at poll rates of a parent or root device node in network object
                                    Try
                                        ' A positive poll rate is added to the network's
                                        ' PollTimes, and failures of that Add are ignored.
                                        If dvDev.ZWData.PollRate > 0 Then
                                            Try
                                                ZN1.PollTimes.Add(dvDev.ZWData.PollRate)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    LogicN = LogicN + 1
                                End If
                                If ZN1.Modified Then bNetworkModified = True
                            Next
                        Next
                        ' Every network is queued once for a save when any network was created,
                        ' found modified, or had dirty device data.
                        If bNetworkModified Then
                            For Each ZN2 As clsZWNetwork_V3dot0 In DM.Network_Get_All
                                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, ZN2, 0)
                            Next
                        End If
                        Util.LogInfo(LogicN.ToString & " total Z-Wave Data Objects loaded.")
                    End If
                End If
            Catch ex As Exception
                Util.LogError(sThisSub & " Exception error loading Z-Wave Nodes: " & ex.Message)
                bRetVal = False
                Exit Do
            End Try
' Scenes are loaded last, grouped by HomeID in the same way. Each network's scenes are cleared
' first, so the stored list replaces what was in memory.
ZW_Scenes_Data:
            LogicN = 0
            Dim ZWS As clsZWScene = Nothing
            Try
                Dim LZWS As List(Of clsZWScene) = HSDB.GetZWScenes("*")
                If LZWS Is Nothing Then GoTo ZW_Scenes_Exit
                If LZWS.Count < 1 Then GoTo ZW_Scenes_Exit
                Try
                    ' HSDB.CheckProcess_Scene runs before the scenes are grouped, and its
                    ' exceptions are ignored.
                    HSDB.CheckProcess_Scene()
                Catch ex As Exception
                End Try
                Dim SList As New SortedList
                For Each ZWS In LZWS
                    If ZWS Is Nothing Then Continue For
                    If ZWS.HomeID Is Nothing Then Continue For
                    If String.IsNullOrEmpty(ZWS.HomeID.Trim) Then Continue For
                    If SList.ContainsKey(ZWS.HomeID.Trim.ToUpper) Then
                        Dim lD As List(Of clsZWScene) = CType(SList(ZWS.HomeID.Trim.ToUpper), List(Of clsZWScene))
                        If lD Is Nothing Then lD = New List(Of clsZWScene)
                        lD.Add(ZWS)
                        SList.Item(ZWS.HomeID.Trim.ToUpper) = lD
                    Else
                        Dim lD As New List(Of clsZWScene)
                        lD.Add(ZWS)
                        SList.Add(ZWS.HomeID.Trim.ToUpper, lD)
                    End If
                Next
                For nS As Integer = 0 To SList.Count - 1
                    Dim lScenes As List(Of clsZWScene) = CType(SList.GetByIndex(nS), List(Of clsZWScene))
                    If lScenes Is Nothing Then Continue For
                    If lScenes.Count < 1 Then Continue For
                    ZN1 = Nothing
                    sHomeID = lScenes.Item(0).HomeID
                    bHomeID = lScenes.Item(0).HomeIDRaw
                    Try
                        ZN1 = DM.Network_Get_30(sHomeID)
                    Catch ex As Exception
                        ZN1 = Nothing
                    End Try
                    If ZN1 Is Nothing Then
                        If bHomeID(0) = 0 AndAlso bHomeID(1) = 0 AndAlso bHomeID(2) = 0 AndAlso bHomeID(3) = 0 Then Continue For
                        Try
                            DM.Network_Add_New(bHomeID)
                        Catch ex As Exception
                        End Try
                        Try
                            ZN1 = DM.Network_Get_30(sHomeID)
                        Catch ex As Exception
                            ZN1 = Nothing
                        End Try
                        If ZN1 Is Nothing Then Continue For
                    End If
                    ZN1.Scene_ClearAll(True)
                    For Each ZWS In lScenes
                        If ZWS Is Nothing Then Continue For
                        ' A scene that isn't marked manual but whose name starts with
                        ' "ManualScene_" is removed from the network and deleted from the
                        ' database, by object or else by name and HomeID, and isn't loaded.
                        If ZWS.IsManual = False Then
                            If ZWS.SceneName.Trim.StartsWith("ManualScene_") Then
                                Try
                                    ZN1.Scene_Remove(ZWS.SceneName)
                                Catch ex As Exception
                                End Try
                                Try
                                    If Not HSDB.DeleteZWScene(ZWS) Then
                                        HSDB.DeleteZWScene(ZWS.SceneName, ZWS.HomeID)
                                    End If
                                Catch ex As Exception
                                End Try
                                Continue For
                            End If
                        End If
                        ZN1.Scene_Add(ZWS)
                        LogicN = LogicN + 1
                    Next
                Next
            Catch ex As Exception
                Util.LogError("Exception error loading Z-Wave SCENE data: " & ex.Message)
                bRetVal = False
                Exit Do
            End Try
ZW_Scenes_Exit:
            ' After a load that produced any networks or devices, an old-version database is
            ' rebuilt with Reload_Database(True). Otherwise the current file is copied into the
            ' next backup slot chosen by GetBackupFileName.
            If DM.Network_Count + DM.Device_Count > 0 Then
                If bNeedSave Then
                    Dim s As String = Database_Utils.Reload_Database(True)
                    If s IsNot Nothing Then
                        If s.Trim <> "" Then
                            bReloadOk = False
                            Util.LogError("Reloading DB: " & s)
                        End If
                    End If
                Else
                    Dim sBackupLoad As String = ""
                    Dim bBackupFailed As Boolean = False
                    sBackupLoad = Database_Utils.GetBackupFileName(gConfigFilename)
                    If sBackupLoad = "" Then
                        Util.LogError("Error establishing backup filename for current Z-Wave database file!")
                    Else
                        ' File.Copy without overwrite fails on an existing file, so the chosen
                        ' slot is deleted first.
                        If System.IO.File.Exists(Util.FixPath(sBackupLoad)) Then System.IO.File.Delete(Util.FixPath(sBackupLoad))
                        Try
                            System.IO.File.Copy(Util.FixPath(gConfigFilename), Util.FixPath(sBackupLoad))
                        Catch ex As Exception
                            Util.LogError("Error copying current Z-Wave database file to backup file, please SAVE your CONFIG directory as a backup.")
                            Util.LogError("Error is " & ex.Message & " for file " & sBackupLoad)
                            bBackupFailed = True
                        End Try
                    End If
                End If
            End If
            ' DBLoaded is set even when the rebuild failed, while the return value reports the
            ' rebuild result through bReloadOk.
            DBLoaded = True
            bRetVal = bReloadOk
            Exit Do
        Loop
        Return bRetVal
    End Function

    ''' <summary>
    ''' Backs up and recreates the database file, returning "" on success or an error message. Order
    ''' matters: the worker is stopped first, then HSDB is dropped, the file is waited on until
    ''' free, copied to a backup slot and deleted, and an empty database is created in its place.
    ''' With SaveData True the queue is discarded and a full save refills the new file.
    ''' </summary>
    Friend Function Reload_Database(ByVal SaveData As Boolean) As String
        Dim sBackup As String = ""
        ' The stop flag makes the save thread leave its loop, and Set wakes it if it is waiting.
        ' HSDB is cleared only after the thread has ended.
        bStopSaveItemThread = True
        If SaveItemThread_MRE Is Nothing Then
        Else
            SaveItemThread_MRE.Set()
        End If
        ' When the caller is the worker itself, through SaveConfigDBReal, the wait is skipped,
        ' because the thread would wait on itself forever. The flag is then cleared before the
        ' worker checks it again, so the worker keeps running.
        If SaveItemThread Is Nothing OrElse SaveItemThread Is Thread.CurrentThread Then
        Else
            ' Checks every 500 ms until the worker ends. There is no timeout, so this waits as
            ' long as the current item takes.
            While True
                If Not SaveItemThread.IsAlive Then
                    Exit While
                Else
                    Util.DoWait(500)
                End If
            End While
        End If
        bStopSaveItemThread = False
        If Not HSDB Is Nothing Then
            HSDB = Nothing
        End If

        If Util.IsFileInUse(Util.FixPath(gConfigFilename)) Then
            Dim progTime As DateTime = Now
            Dim v1 As Boolean
            Do
                Util.DoWait(1000)
                v1 = Util.IsFileInUse(Util.FixPath(gConfigFilename))
                ' Seconds is the seconds part of the elapsed time, 0 to 59. With one-second checks
                ' the warning appears about every ten seconds, for example at 10 s and at 20 s,
                ' until the file is free or 90 seconds have passed.
                If Now.Subtract(progTime).Seconds Mod 10 = 0 Then
                    Util.LogWarning("Waiting for the file " & gConfigFilename & " to become available, it is currently in use.")
                End If
            Loop While v1 And Now.Subtract(progTime).TotalSeconds < 90
        End If
        sBackup = Database_Utils.GetBackupFileName(gConfigFilename)
        If sBackup = "" Then
            Util.LogError("Error establishing backup filename for current config file - please use SAVE AS now to save your configuration.")
            Return "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration."
        End If
        ' The old backup in the chosen slot is removed so that File.Copy, which doesn't overwrite,
        ' can succeed.
        If System.IO.File.Exists(Util.FixPath(sBackup)) Then System.IO.File.Delete(Util.FixPath(sBackup))
        Try
            System.IO.File.Copy(Util.FixPath(gConfigFilename), Util.FixPath(sBackup))
        Catch ex As Exception
            Util.LogError("Error copying current config file to backup file, please use SAVE AS now to save your configuration.")
            Util.LogError("Error is " & ex.Message & " for file " & sBackup)
            Return "Error copying current config file to backup file, Error is " & ex.Message & " for file " & sBackup
        End Try
        Try
            ' The original file is deleted so that Check_And_Create_DB finds no file and creates a
            ' new database under the same name.
            System.IO.File.Delete(Util.FixPath(gConfigFilename))
        Catch ex As Exception
            Util.LogError("Error deleting current configuration file, please use SAVE AS now to save your configuration.")
            Util.LogError("Error is " & ex.Message & " for file " & gConfigFilename)
            Return "Error deleting current configuration file, Error is " & ex.Message & " for file " & gConfigFilename
        End Try
        If HSDB Is Nothing Then HSDB = New ZWDatabase
        Dim sFilename As String = gConfigFilename.Trim
        Check_And_Create_DB(sFilename)
        If SaveData Then
            ' DBLoaded is forced on because SaveConfigDBReal refuses to write otherwise. The queue
            ' is replaced and the re-entry guard cleared, so old queued items aren't replayed and
            ' the full save below isn't blocked.
            DBLoaded = True
            If DataBaseQ.Count > 0 Or gInConfigSave Then
                DataBaseQ = New ConcurrentQueue(Of SaveDBItem)
                gInConfigSave = False
            End If
            Dim vTemp As Boolean = SaveConfigDBReal(Util.DBDoWhat.SaveEverything)
            If vTemp = False Then
                Return "Error saving configuration database - check your Z-Wave.db and restore from backup if necessary."
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Copies the current config file into the next rotating backup slot without closing anything
    ''' first. Returns "" on success or an error message, and uses the paths without FixPath.
    ''' </summary>
    Friend Function Backup_Database_Real() As String
        Dim sBackup As String = ""
        sBackup = Database_Utils.GetBackupFileName(gConfigFilename)
        If sBackup = "" Then
            Return "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration."
        End If

        Try
            If System.IO.File.Exists(sBackup) Then System.IO.File.Delete(sBackup)
            System.IO.File.Copy(gConfigFilename, sBackup)
        Catch ex As Exception
            Util.LogError("Error copying current config file to backup file, please use SAVE AS now to save your configuration.")
            Util.LogError("Error is " & ex.Message & " for file " & sBackup)
            Return "Error copying current config file to backup file, please use SAVE AS now to save your configuration." & vbCrLf & "Error is " & ex.Message & " for file " & sBackup
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Returns the most recently written backup among Backup\&lt;name&gt;_1.db to _5.db beside the
    ''' config, or "" if there is none. Example: C:\HS\Config\Z-Wave.db gives sPath C:\HS\Config\,
    ''' sFile Z-Wave and candidates like C:\HS\Config\Backup\Z-Wave_2.db. On Error Resume Next means
    ''' any error moves on to the next statement.
    ''' </summary>
    Public Function GetRestoreFileName(CurrConfig As String, ByRef sPath As String, ByRef sFile As String) As String
        Dim a1 As String = ""
        Dim f As Integer = 0
        Dim f1 As Integer = 0
        Dim f2 As Integer = 0
        Dim dtOldest As DateTime
        Dim dtNew As DateTime
        On Error Resume Next
        sPath = ""
        sFile = ""
        ' The starting time is a fixed early date, so any existing backup is newer and is
        ' selected.
        dtOldest = "April 1, 1966 12:00:00 AM"
        For f = CurrConfig.Length - 1 To 0 Step -1
            If CurrConfig.Substring(f, 1) = "\" Then
                Exit For
            End If
        Next
        If f = 0 Then
            Return ""
        End If
        sPath = CurrConfig.Substring(0, f + 1)
        sFile = CurrConfig.Substring(f + 1)
        ' Names shorter than five characters, such as a.db, are rejected, and sFile is cleared so
        ' the caller sees no base name.
        If sFile.Length < 5 Then
            sFile = ""
            Return ""
        End If
        sFile = sFile.Substring(0, sFile.Length - 3)
        f1 = 1
        f2 = 0
        Do While f1 < 5 + 1
            a1 = sPath & "Backup\" & sFile & "_" & f1.ToString & ".db"
            If System.IO.File.Exists(a1) Then
                dtNew = System.IO.File.GetLastWriteTime(a1)
                ' Only a strictly newer write time replaces the current choice, so between two
                ' slots with the same time the lower number wins.
                If dtNew.Subtract(dtOldest).TotalMilliseconds > 0 Then
                    dtOldest = dtNew
                    f2 = f1
                End If
            End If
            f1 += 1
        Loop
        If f2 = 0 Then
            sFile = ""
            Return ""
        End If
        a1 = sPath & "Backup\" & sFile & "_" & f2.ToString & ".db"
        Return a1
    End Function

    ''' <summary>
    ''' Chooses the backup slot to write next, creating the Backup folder if needed. The first
    ''' missing slot from _1 to _5 is returned at once. If all five exist, the one with the oldest
    ''' write time is returned. Example: _1 and _2 exist and _3 is missing, so _3 is returned. If
    ''' all five exist and _4 is oldest, _4 is returned for the caller to overwrite.
    ''' </summary>
    Public Function GetBackupFileName(ByVal CurrConfig As String) As String
        Dim a1 As String = ""
        Dim f As Integer = 0
        Dim f1 As Integer = 0
        Dim f2 As Integer = 0
        Dim sFilename As String = ""
        Dim sFilenameNew As String = ""
        Dim dtOldest As DateTime
        Dim dtNew As DateTime
        On Error Resume Next
        ' The starting time is a fixed far-future date, so the first existing slot always
        ' qualifies as oldest.
        dtOldest = "April 1, 2099 12:00:00 AM"
        ' Scans back for the last slash or backslash. Mid is 1-based, so Left(CurrConfig, f) keeps
        ' the folder with its trailing separator.
        For f = CurrConfig.Length To 1 Step -1
            If Mid(CurrConfig, f, 1) = "\" Or Mid(CurrConfig, f, 1) = "/" Then Exit For
        Next
        If f = 1 Then
            Return ""
        End If
        sFilename = Left(CurrConfig, f)
        sFilenameNew = Mid(CurrConfig, f + 1)
        If sFilenameNew.Length < 5 Then
            Return ""
        End If
        sFilenameNew = Left(sFilenameNew, sFilenameNew.Length - 3)
        f1 = 1
        f2 = 0

        Do While f1 < 5 + 1
            a1 = sFilename & "Backup\" & sFilenameNew & "_" & f1.ToString & ".db"
            If System.IO.File.Exists(Util.FixPath(a1)) Then
                dtNew = System.IO.File.GetLastWriteTime(a1)
                ' DateDiff in seconds is zero or positive when this slot is no newer than the
                ' oldest so far. Because ties count, among equal times the highest slot number is
                ' picked.
                If DateDiff(DateInterval.Second, dtNew, dtOldest, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= 0 Then
                    dtOldest = dtNew
                    f2 = f1
                End If
            Else
                f2 = f1 : Exit Do
            End If
            f1 += 1
        Loop

        If f2 = 0 Then
            Return ""
        End If

        If System.IO.Directory.Exists(Util.FixPath(sFilename & "\Backup")) = False Then
            System.IO.Directory.CreateDirectory(Util.FixPath(sFilename & "\Backup"))
        End If
        a1 = sFilename & "Backup\" & sFilenameNew & "_" & f2.ToString & ".db"
        Return a1
    End Function


    ''' <summary>
    ''' Reads column i as a string into Obj, giving "" for NULL. Like the other ReadDB overloads, an
    ''' exception is logged and Obj keeps its earlier value, and a Nothing reader returns at once.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As String, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = ""
            Else
                Obj = SQLreader.GetString(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Integer overload: NULL becomes 0, and GetInt32 reads the value.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Integer, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt32(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' DateTime overload: NULL becomes Nothing, which for a DateTime is DateTime.MinValue.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As DateTime, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = SQLreader.GetDateTime(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Int16 overload: NULL becomes 0, and GetInt16 reads the value.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Int16, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt16(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Boolean overload: NULL becomes False.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Boolean, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = False
            Else
                Obj = SQLreader.GetBoolean(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Double overload: NULL becomes 0.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Double, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetDouble(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Single overload: NULL becomes 0, and the value is read as a float.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Single, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetFloat(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Byte overload: NULL becomes 0.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Byte, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetByte(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Decimal overload: NULL becomes 0.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Decimal, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetDecimal(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Long overload: NULL becomes 0, and GetInt64 reads the value.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj As Long, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = 0
            Else
                Obj = SQLreader.GetInt64(i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Byte-array overload: NULL becomes Nothing, and a blob is read in chunks by GetBytesUtil.
    ''' </summary>
    Friend Sub ReadDB(ByRef Obj() As Byte, ByRef SQLreader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer)
        If SQLreader Is Nothing Then Exit Sub
        Try
            If SQLreader.IsDBNull(i) Then
                Obj = Nothing
            Else
                Obj = GetBytesUtil(SQLreader, i)
            End If
        Catch ex As Exception
            Util.LogError("Exception reading a data type from the database.  Item is " & SQLreader.GetName(i) & ", Dest type is " & Obj.GetType.ToString & " Ex=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads a blob column in 2048-byte chunks, moving the read offset each time until GetBytes
    ''' returns 0. Example: 5000 bytes are read as 2048, 2048 and 904, and the last call returns 0,
    ''' giving a 5000-byte array.
    ''' </summary>
    Friend Function GetBytesUtil(ByVal reader As System.Data.SQLite.SQLiteDataReader, ByVal i As Integer) As Byte()
        ' The size of the read buffer.
        Const BUFFER_SIZE = 2048
        ' The read buffer to fill with blob contents.
        Dim buffer(0 To BUFFER_SIZE - 1) As Byte
        ' The count of bytes read.
        Dim bytesRead As Long
        ' The number of bytes read to date, which will serve as our start
        ' position in the buffer on each subsequent read.
        Dim bytesReadToDate As Long = 0
        ' Initializes a memory stream into which we will blit blob bytes.
        Dim stream As New System.IO.MemoryStream()

        Try
            ' Read bytes into the buffer until there are no bytes left to read.
            Do While (InlineAssignHelper(bytesRead, reader.GetBytes(i, bytesReadToDate, buffer, 0, buffer.Length))) > 0
                ' Creates a new chunk array to hold only the bytes read.
                Dim chunk(CInt(bytesRead - 1)) As Byte
                ' Copy only those bytes from the buffer.
                System.Buffer.BlockCopy(buffer, 0, chunk, 0, Convert.ToInt32(bytesRead))
                ' Blits them into the stream.
                stream.Write(chunk, 0, chunk.Length)
                ' Increments the bytes read count.
                bytesReadToDate += bytesRead
            Loop
            ' Transforms the stream into a byte array and returns it to the caller.
            Return stream.ToArray()
        Finally
            ' Disposes of the memory stream.
            If stream IsNot Nothing Then
                CType(stream, System.IDisposable).Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Assigns value to target and also returns it, so the chunk loop in GetBytesUtil can store and
    ''' test the byte count in one While condition.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
End Module
End Namespace
