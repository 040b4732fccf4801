' Keeps two stores behind the Z-Wave settings page: lock PIN codes per lock node, held in
' LockPinCodesAll and saved encrypted as JSON, and written configuration parameter values per
' node, held in ParmWritesAll and saved as plain JSON. LockLoadPinCodes and LoadParmWrites must
' run before the other methods, which read those lists directly. Lock entries are looked up under
' "homeid_nodeid" first and then under the bare node id, so home id "H" and node 5 try "H_5" and
' then "5". Adding, removing or clearing codes saves the whole list right away. A failed lock load
' sets a flag that blocks later saves.
Imports Scheduler
Imports HomeSeerAPI
Imports System.Web.HttpUtility

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "Constants"
    Private Const MAX_COLUMNS As Integer = 8
#End Region

#Region "Members"
    Dim mBattery_OK As Integer
    Dim mBatteryFW_OK As Integer


    Dim vst As Class_NoObfuscation.ZWaveVersionInfo

    Dim iTR As Byte

    Dim gLastGenericNode As Byte
    Dim gLastGenericParmNumber As Short
    Dim gLastGenericParmSize As Byte
    Dim user_code_current As Byte
    ''' <summary>
    ''' Set by LockLoadPinCodes when an existing file could not be read back, and checked by
    ''' SaveLockPinCodes so that the file on disk is not replaced by the empty list that loading
    ''' left behind.
    ''' </summary>
    Dim mLockPinLoadFailed As Boolean
#End Region

    ''' <summary>Returns False when the codes could not be saved.</summary>
    Function SaveLockPinCodes() As Boolean
        Try
            ' The throw goes to the Catch below, so a blocked save is logged and returns False
            ' like any other failure.
            If mLockPinLoadFailed Then Throw New InvalidOperationException("Stored lock PIN codes were not loaded, so the file is kept.")
            Dim LockPinCodesFull As String = FixPath(gExePath & "\Data\Z-Wave\lock_pin_codes.json.enc")

            ' Saving uses JavaScriptSerializer while loading uses Newtonsoft.Json, so any change
            ' to LockPinCodesList must keep the JSON readable by both.
            Dim sOut As String = (New System.Web.Script.Serialization.JavaScriptSerializer()).Serialize(LockPinCodesAll)
            ' An empty serialization writes nothing but still returns True.
            If sOut <> "" Then
                Dim enc As String = CryptoAPI.EncryptData(sOut, s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9, "", "")
                IO.File.WriteAllText(LockPinCodesFull, enc)
            End If
            Return True
        Catch ex As Exception
            Util.LogError("The lock PIN codes were not saved: " & ex.Message, Nothing)
            Return False
        End Try
    End Function

    Sub LockLoadPinCodes()
        ' Cleared first so that each load judges only its own result. A missing file is not a
        ' failure, and the list then starts empty.
        mLockPinLoadFailed = False
        Try
            Dim LockPinCodesFull As String = FixPath(gExePath & "\Data\Z-Wave\lock_pin_codes.json.enc")
            If IO.File.Exists(LockPinCodesFull) Then
                Dim enc As String = IO.File.ReadAllText(LockPinCodesFull)

                Dim sOut As String = CryptoAPI.DecryptData(enc, s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9, "", "")
                Dim oSerializationSettings As New Newtonsoft.Json.JsonSerializerSettings()
                ' Type names found in the JSON are not used to choose the types that get built.
                oSerializationSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None

                LockPinCodesAll = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LockPinCodesList)(sOut, oSerializationSettings)
                ' A file that does not decrypt gives "" and so no list: it is kept as well.
                If LockPinCodesAll Is Nothing AndAlso enc.Trim <> "" Then mLockPinLoadFailed = True
            End If
        Catch ex As Exception
            mLockPinLoadFailed = True
        End Try

        ' Leaves the list non-null, so later lookups and adds have a list to work on after a
        ' failed or missing load.
        If LockPinCodesAll Is Nothing Then LockPinCodesAll = New LockPinCodesList
    End Sub

    Public Function LockGetAllLockCodes() As String
        Try
            ' Returns the decrypted JSON text as it stands, without parsing it. Any failure, or a
            ' missing file, gives the fixed error JSON below.
            Dim LockPinCodesFull As String = FixPath(gExePath & "\Data\Z-Wave\lock_pin_codes.json.enc")
            If IO.File.Exists(LockPinCodesFull) Then
                Dim enc As String = IO.File.ReadAllText(LockPinCodesFull)

                Dim sOut As String = CryptoAPI.DecryptData(enc, s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9, "", "")

                Return sOut
            End If
        Catch ex As Exception
        End Try

        Return "{ ""Response"":""Error, no data"" }"
    End Function

    Public Sub LockClearLockPinCodesForNode(homeid As String, nodeid As Integer)
        Try
            ' Only the first key that matches is cleared, and the file is saved only when a match
            ' was found.
            Dim parm_name_find As String = homeid & "_" & nodeid.ToString

            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Clear()
                SaveLockPinCodes()
                Exit Sub
            End If

            parm_name_find = CStr(nodeid)
            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Clear()
                SaveLockPinCodes()
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function LockGetPinCode(homeid As String, nodeid As Integer, location As Integer) As Byte()
        Try
            ' The bare node id key is also tried when "homeid_nodeid" exists but has no entry at
            ' this location. Nothing is returned when neither key has the location or when a
            ' lookup throws.
            Dim parm_name_find As String = homeid & "_" & nodeid.ToString
            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    Return LockPinCodesAll.pin_nodes(parm_name_find).pin_values(location.ToString).pin_code
                End If
            End If

            parm_name_find = CStr(nodeid)
            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    Return LockPinCodesAll.pin_nodes(parm_name_find).pin_values(location.ToString).pin_code
                End If
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Public Function LockGetPinUser(homeid As String, nodeid As Integer, location As Integer) As String
        Try
            ' Same two-key search as LockGetPinCode, but a miss gives "" instead of Nothing.
            Dim parm_name_find As String = homeid & "_" & nodeid.ToString
            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    Return LockPinCodesAll.pin_nodes(parm_name_find).pin_values(location.ToString).pin_user
                End If
            End If

            parm_name_find = CStr(nodeid)
            If LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    Return LockPinCodesAll.pin_nodes(parm_name_find).pin_values(location.ToString).pin_user
                End If
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    Public Function LockRemovePinUser(homeid As String, nodeid As Integer, location As Integer) As Boolean
        Try
            ' Unlike the getters, the bare node id key is tried only when "homeid_nodeid" is
            ' missing entirely, not when that entry lacks the location. This works on the list
            ' held by plugin.SettingsPage.
            Dim parm_name_find As String = homeid & "_" & nodeid.ToString
            If plugin.SettingsPage.LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Remove(location.ToString)
                End If
            Else
                parm_name_find = CStr(nodeid)
                If plugin.SettingsPage.LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                    If plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                        plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Remove(location.ToString)
                    End If
                End If
            End If

            ' This saves even when nothing was removed. False is returned when the save fails.
            If Not plugin.SettingsPage.SaveLockPinCodes() Then Return False

        Catch ex As Exception
        End Try

        Return True
    End Function


    Public Function LockAddPinCode(homeid As String, nodeid As Integer, location As Integer, pincode() As Byte, user_name As String) As Boolean
        Try
            Dim lp As New LockPinEntry
            lp.pin_code = pincode
            ' An empty user_name leaves pin_user at whatever LockPinEntry gives it by default.
            If user_name <> "" Then lp.pin_user = user_name

            ' Each new code is stored under "homeid_nodeid", never under the bare node id. Any
            ' code already at this location is removed first, so the Add below cannot hit a
            ' duplicate key.
            Dim parm_name_find As String = homeid & "_" & nodeid
            If plugin.SettingsPage.LockPinCodesAll.pin_nodes.ContainsKey(parm_name_find) = True Then
                If plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.ContainsKey(location.ToString) = True Then
                    plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Remove(location.ToString)
                End If
            Else
                plugin.SettingsPage.LockPinCodesAll.pin_nodes.Add(parm_name_find, New LockPinCodes)
            End If

            plugin.SettingsPage.LockPinCodesAll.pin_nodes(parm_name_find).pin_values.Add(location.ToString, lp)
            ' The entry stays in memory even when saving fails, and False only reports the failed
            ' save.
            If Not plugin.SettingsPage.SaveLockPinCodes() Then Return False
        Catch ex As Exception
        End Try

        Return True
    End Function

    Public Function LockGetFreePinLocation(homeid As String, nodeid As Integer, max_codes As Integer) As Integer
        Try
            ' For max_codes 3 with locations "1" and "3" in use, the loop returns 2. With all
            ' three in use the loop ends with x at 4, which gives -1. A node with no entry under
            ' either key gives 1, and an unexpected error gives -2.
            Dim parm_name_find As String = homeid & "_" & nodeid
            Dim lpc As LockPinCodes = Nothing

            Try
                lpc = plugin.SettingsPage.LockPinCodesAll.pin_nodes.Item(parm_name_find)    'this throws exception if the key doesn't find it.
            Catch ex As Exception
            End Try
            If lpc Is Nothing Then
                Try
                    lpc = plugin.SettingsPage.LockPinCodesAll.pin_nodes.Item(CStr(nodeid))    'this throws exception if the key doesn't find it.
                Catch ex As Exception
                End Try
            End If

            If lpc Is Nothing = False Then
                Dim x As Integer
                ' Locations are counted from 1, and only up to max_codes.
                For x = 1 To max_codes
                    If lpc.pin_values.ContainsKey(CStr(x)) = True Then Continue For
                    Return x
                Next

                If x > max_codes Then Return -1    'no free slots
            Else
                Return 1    'no codes
            End If
        Catch ex As Exception
        End Try

        Return -2
    End Function

    Sub SaveParmWrites()
        Try
            Dim ParmWriteFile As String = FixPath(gExePath & "\Data\Z-Wave\parameter_values.json")

            ' Parameter writes are stored unencrypted. Any write error is ignored, so a caller
            ' cannot tell that the file was not saved.
            Dim sOut As String = (New System.Web.Script.Serialization.JavaScriptSerializer()).Serialize(ParmWritesAll)
            If sOut <> "" Then
                IO.File.WriteAllText(ParmWriteFile, sOut)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Sub LoadParmWrites()
        Try
            Dim ParmWriteFile As String = FixPath(gExePath & "\Data\Z-Wave\parameter_values.json")
            If IO.File.Exists(ParmWriteFile) Then
                Dim sIn As String = IO.File.ReadAllText(ParmWriteFile)
                Dim oSerializationSettings As New Newtonsoft.Json.JsonSerializerSettings()
                oSerializationSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None

                ' A failed parse keeps the file untouched. Since the exception is swallowed,
                ' ParmWritesAll is left as it was before the call, or replaced by an empty list
                ' below when it was null.
                ParmWritesAll = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ParmWritesList)(sIn, oSerializationSettings)
            End If
        Catch ex As Exception
        End Try

        If ParmWritesAll Is Nothing Then ParmWritesAll = New ParmWritesList
    End Sub

    Sub ParmResetNode(nodeid As Integer)
        Try
            ' Parameter entries are keyed by node id alone, with no home id, unlike the lock
            ' codes. A node that has no entry is left alone, and nothing is saved for it.
            If ParmWritesAll.parm_nodes.ContainsKey(nodeid.ToString) = True Then
                ParmWritesAll.parm_nodes(nodeid.ToString).parm_values.Clear()
                SaveParmWrites()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

End Namespace
