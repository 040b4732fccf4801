''' <summary>
''' Holds the cameras a user has entered by hand in the "Manual Cameras" section of hspi_HSTouch.ini
''' and answers URL lookups for them. LoadCameras rebuilds CamList from that section, one
''' CamDescManual per camera name, and must run before GetURL or GetURLPan, since New leaves CamList
''' empty. Each INI key has the form type_name, so "url_Porch" and "urlpanleftstart_Porch" fill the
''' view URL and the left-pan start URL of the same camera, Porch. GetURL returns the bare view URL,
''' while GetURLPan returns a pan URL wrapped in a script call string.
''' </summary>
Class ManualCamera
    ''' <summary>
    ''' Every field starts as an empty string, so a camera with no line for a given pan direction
    ''' yields "" rather than Nothing.
    ''' </summary>
    Class CamDescManual
        Public CamName As String
        Public CamURL As String
        Public CamURLPanRightStart As String
        Public CamURLPanRightStop As String
        Public CamURLPanLeftStart As String
        Public CamURLPanLeftStop As String
        Public CamURLPanUpStart As String
        Public CamURLPanUpStop As String
        Public CamURLPanDownStart As String
        Public CamURLPanDownStop As String
        Public Sub New()
            CamName = ""
            CamURL = ""
            CamURLPanRightStart = ""
            CamURLPanRightStop = ""
            CamURLPanLeftStart = ""
            CamURLPanLeftStop = ""
            CamURLPanUpStart = ""
            CamURLPanUpStop = ""
            CamURLPanDownStart = ""
            CamURLPanDownStop = ""
        End Sub
    End Class


    ''' <summary>
    ''' Keyed by camera name with the default comparer, so lookups by name are case-sensitive.
    ''' </summary>
    Public CamList As New SortedList
    Public Sub New()

    End Sub
    Public Sub LoadCameras()
        CamList = New SortedList
        Dim iniarray() As String = hs.GetINISectionEx("Manual Cameras", "hspi_HSTouch.ini")
        If Not iniarray Is Nothing Then
            Dim FoundOne As Boolean = False
            For Each ln As String In iniarray
                If ln.Contains("=") Then
                    ' An exception on a line skips only that line, and is logged. A key with no
                    ' "_" ends up here, because Substring(0, -1) throws.
                    Try
                        Dim cd As New CamDescManual
                        Dim st_key As String
                        Dim st_val As String
                        st_key = ln.Substring(0, ln.IndexOf("="))
                        st_val = ln.Substring(ln.IndexOf("=") + 1)
                        ' FoundOne never resets within a load, so once one line has a value, later
                        ' lines add their camera even with an empty value, while earlier lines
                        ' with empty values add nothing.
                        If st_val <> "" Then
                            FoundOne = True
                        End If
                        ' The name is everything after the first "_", so "url_Front_Door" names
                        ' the camera "Front_Door".
                        st_key = st_key.Substring(st_key.IndexOf("_") + 1)

                        ' Reusing the stored object lets several lines fill one camera; the
                        ' SortedList holds a reference, so the changes below reach the listed
                        ' entry without adding it again.
                        If CamList.ContainsKey(st_key) Then
                            cd = CamList(st_key)
                        Else
                            cd = New CamDescManual
                        End If

                        cd.CamName = st_key

                        Dim type_key As String = ln.Substring(0, ln.IndexOf("_"))
                        ' Prefixes match exactly and in lower case; any other prefix can still
                        ' create the camera but sets none of its URLs.
                        Select Case type_key
                            Case "url"
                                cd.CamURL = st_val
                            Case "urlpanrightstart"
                                cd.CamURLPanRightStart = st_val
                            Case "urlpanrightstop"
                                cd.CamURLPanRightStop = st_val
                            Case "urlpanleftstart"
                                cd.CamURLPanLeftStart = st_val
                            Case "urlpanleftstop"
                                cd.CamURLPanLeftStop = st_val
                            Case "urlpanupstart"
                                cd.CamURLPanUpStart = st_val
                            Case "urlpanupstop"
                                cd.CamURLPanUpStop = st_val
                            Case "urlpandownstart"
                                cd.CamURLPanDownStart = st_val
                            Case "urlpandownstop"
                                cd.CamURLPanDownStop = st_val
                        End Select
                        If FoundOne Then
                            If Not CamList.ContainsKey(st_key) Then
                                Try
                                    CamList.Add(st_key, cd)
                                Catch ex As Exception
                                    hs.WriteLog("HSTouch Server", "Cannot read camera from INI file, possible duplicate camera name. Make sure all of your manually added cameras have a unique name.")
                                End Try

                            End If
                        End If
                    Catch ex As Exception
                        hs.WriteLog("HSTouch Server", "Cannot read camera from INI file line: " & ln & " (" & ex.Message & ")")
                    End Try
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns "" when the name is not a key of CamList.
    ''' </summary>
    Public Function GetURL(ByVal cam_name As String) As String
        GetURL = ""
        If Me.CamList.Contains(cam_name) Then
            Dim cd As CamDescManual
            cd = Me.CamList(cam_name)
            Return cd.CamURL
        End If

    End Function
    Public Function GetURLPan(ByVal cam_name As String, ByVal pan_type As FoscamFinder.PanCommand) As String
        GetURLPan = ""
        If Me.CamList.Contains(cam_name) Then
            Dim cd As CamDescManual
            cd = Me.CamList(cam_name)
            If cd.CamName.ToLower = cam_name.ToLower Then
                Select Case pan_type
                    Case Is = FoscamFinder.PanCommand.PAN_RIGHT_START
                        Return "&fhs.GetURL(""" & cd.CamURLPanRightStart & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_RIGHT_STOP
                        Return "&fhs.GetURL(""" & cd.CamURLPanRightStop & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_LEFT_START
                        Return "&fhs.GetURL(""" & cd.CamURLPanLeftStart & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_LEFT_STOP
                        Return "&fhs.GetURL(""" & cd.CamURLPanLeftStop & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_UP_START
                        Return "&fhs.GetURL(""" & cd.CamURLPanUpStart & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_UP_STOP
                        Return "&fhs.GetURL(""" & cd.CamURLPanUpStop & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_DOWN_START
                        Return "&fhs.GetURL(""" & cd.CamURLPanDownStart & ""","""",true,80);"
                    Case Is = FoscamFinder.PanCommand.PAN_DOWN_STOP
                        Return "&fhs.GetURL(""" & cd.CamURLPanDownStop & ""","""",true,80);"
                End Select


            End If
        End If

    End Function
End Class
