' Programs one scene level into a device through the Scene Actuator Configuration Set helper, but
' only for a parent device whose node supports the Scene Activation class. Every failure,
' including an exception from the helper, comes back as the string ERROR. On success the helper's
' own string is returned.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI

Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Class ZWApplication

    Friend Function SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(ByRef zd As clsZWaveDevice, _
                                                                ByVal SceneID As Integer, _
                                                                ByVal Duration As Integer, _
                                                                ByVal Level As Integer) As String

        If zd Is Nothing Then Return "ERROR"

        ' Scene ids must fit 1 to 255; 0 and out-of-range values are refused before anything is
        ' sent.
        If SceneID < 1 Or SceneID > 255 Then
            Return "ERROR"
        End If

        Dim returnValue As String = "ERROR"

        ' Child devices, and nodes lacking the class, fall through to ERROR.
        If zd.PARENT Then
            If (mvarAPI.MyNetwork IsNot Nothing) AndAlso (mvarAPI.MyNetwork.NodeSupportsClass(zd, CommandClasses.Types.SCENE_ACTIVATION)) Then
                LogInfo("Programming " & DeviceName(zd) & " for scene " & SceneID.ToString & ", Level " & Level.ToString, Nothing, "")
                'node supports the scene activation command class
                Try
                    returnValue = SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET(zd, SceneID, Duration, Level)
                    LogDebug("PROGRAMMING " & DeviceName(zd) & " FOR SCENE " & SceneID.ToString, Nothing, "")
                Catch ex As Exception
                    Return "ERROR"
                End Try
                Return returnValue
            End If
        End If

        Return "ERROR"

    End Function

End Class
End Namespace
