' Builds the HTML rows of a Z-Wave device settings page where a scene controller button is tied
' either to a manually configured scene or to a named automatic scene on the network. The single
' method appends everything to the caller's StringBuilder. It checks the device, decides whether
' the button is scene controlled, and renders a drop list of automatic scene names. For
' scene-controlled buttons it adds a drop list of free scene IDs, and otherwise hands off to
' ModDevice_ZWave_SceneController_MANUAL for the manual rows. It ends with save and test buttons
' and a note for Cooper controllers.
Imports HomeSeerAPI
Imports Scheduler
Imports HSPI_ZWave.clsZWNetwork_V3dot0
Imports System.Text

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
#Region "Device Property View and Modification pages"

    ''' <summary>
    ''' Writes the scene rows for one device into st. current_parm_val is passed through to the
    ''' manual-configuration helper, and PageName is the owner of every control built here.
    ''' </summary>
    Private Sub ModDevice_ZWave_SceneController(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String)
        Dim s_stubs() As String = Nothing
        Dim zsa As clsZWScene = Nothing
        Dim zsS As clsZWScene = Nothing
        Dim scene_list As Scheduler.clsJQuery.jqDropList = Nothing
        Dim button As Scheduler.clsJQuery.jqButton = Nothing
        Dim is_scene_controlled As Boolean

        ' A missing device or missing device data writes one red error line and returns before any
        ' table rows are emitted.
        If zd Is Nothing Then
            st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error, page for modifying Scene Controller properties was passed an invalid Z-Wave device reference.</b></font><br>" & vbCrLf)
            Exit Sub
        End If

        If zd.ZWData Is Nothing Then
            st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & "<b>Error, page for modifying Scene Controller properties was passed an invalid Z-Wave device DATA reference.</b></font><br>" & vbCrLf)
            Exit Sub
        End If
        Try

            ' zsa may be Nothing when the device has no scene yet. Every later use of it is
            ' guarded by a null check or by the scene-controlled branch.
            zsa = zd.ZWData.Scene

            'scene rows

            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tableheader", 4, Web_UI_Util.HTML_Align.CENTER, , , , , ))
            st.Append("<b>" & RM.GS("show_scenes") & zd.ZWData.Scene_Button.ToString & "</b>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' The hidden field sends the button number back with the form, so the save handler
            ' knows which button the posted scene belongs to.
            st.Append(Web_UI_Util.AddHidden("scene_button", zd.ZWData.Scene_Button.ToString))

            ' The button counts as scene controlled only when its scene is absent or not manual
            ' and the network holds a scene under the device's SceneName. For example, zsa Nothing
            ' with SceneName "Evening" present on the network gives True.
            is_scene_controlled = False
            If zsa IsNot Nothing AndAlso zsa.IsManual Then
                is_scene_controlled = False
            Else
                If zNet.Scene_Exists(zd.ZWData.SceneName) Then
                    is_scene_controlled = True
                End If
            End If

            Dim is_selected As Boolean = False

            'Add button for Scenes page
            button = New clsJQuery.jqButton("LaunchScenes", RM.GS("manage_Zscenes"), PageName, False)
            button.url = "/ZWaveScenes"
            button.toolTip = RM.GS("manage_scenes")
            button.submitForm = False
            button.hyperlink = False
            button.includeClickFunction = True

            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT, , , , , ))
            st.Append(button.Build())
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , , , , , ))
            st.Append("Scene:&nbsp;Manual&nbsp;or&nbsp;Scene&nbsp;Name")
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 2, Web_UI_Util.HTML_Align.LEFT, , , , , ))

            scene_list = New Scheduler.clsJQuery.jqDropList("scene_name", PageName, True)

            ' Value "0" stands for the manual choice and is offered first.
            scene_list.AddItem("Manually Configure Scene Here", "0", True)

            Dim idx As Integer
            ' With no scenes on the network, the list is built with only the manual entry.
            If zNet.Scene_Count < 1 Then GoTo skip_sceneauto
            For idx = 0 To zNet.Scene_Count_MinusOne
                is_selected = False

                zsS = zNet.Scene_Get_ByIndex(idx)

                If zsS Is Nothing Then Continue For
                If zsS.IsManual Then Continue For  'don't allow AUTO devices to select non-auto scenes of the same name

                If is_scene_controlled Then
                    ' Names are compared trimmed and lower-cased, so " Evening" and "evening"
                    ' select the same entry.
                    If zsS.SceneName.Trim.ToLower = zd.ZWData.SceneName.Trim.ToLower Then
                        is_selected = True 'is the current scene name
                    End If
                End If
                scene_list.AddItem(zsS.SceneName.Trim, zsS.SceneName.Trim, is_selected)

            Next
skip_sceneauto:
            st.Append(scene_list.Build())

            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, , , , , , ))
            ' The scene number column is filled only for scene-controlled buttons and is a blank
            ' cell otherwise.
            If is_scene_controlled Then
                If zsa Is Nothing Then
                    st.Append(RM.GS("Scene_num1"))
                Else
                    st.Append(RM.GS("Scene_num2"))

                    scene_list = New Scheduler.clsJQuery.jqDropList("saved_scene_number", PageName, False)
                    Dim freeIDs() As Integer = zNet.gZWave.FreeSceneList
                    ' With no free IDs, a single placeholder item is shown instead of numbers.
                    If freeIDs Is Nothing Then
                        scene_list.AddItem("No Free Scene IDs", "Nothing Available", True)
                        st.Append(scene_list.Build)
                    Else
                        Dim c_idx As Integer
                        Dim c_sel As Integer = -1
                        ' The current ID comes from HomeScene, else from AspireScene, and is -1
                        ' when neither is positive. For example, HomeScene 0 and AspireScene 12
                        ' give 12.
                        If zsa.HomeScene > 0 Then c_sel = zsa.HomeScene Else If zsa.AspireScene > 0 Then c_sel = zsa.AspireScene
                        Dim has_c As Boolean = False
                        For c_idx = 0 To freeIDs.Length - 1
                            If freeIDs(c_idx) = c_sel Then has_c = True : Exit For
                        Next
                        Dim start_idx As Integer
                        ' A current ID in 1..255 that is not among the free IDs is added first as
                        ' an unselected "(Current)" item, so it stays visible.
                        If has_c Or c_sel < 1 Or c_sel > 255 Then
                            start_idx = 0
                        Else
                            scene_list.AddItem(c_sel.ToString & " (Current)", c_sel.ToString, False)
                            start_idx = 0
                        End If
                        For c_idx = start_idx To freeIDs.Length - 1
                            ' The free ID matching the current one is labelled and preselected.
                            ' For example, free IDs {5,12,30} with current 12 select "12
                            ' (Current)". With current 40, "40 (Current)" is listed first and none
                            ' of 5, 12 or 30 is selected.
                            If freeIDs(c_idx) > 0 And freeIDs(c_idx) = c_sel Then
                                scene_list.AddItem(freeIDs(c_idx).ToString & " (Current)", freeIDs(c_idx).ToString, True)
                            Else
                                scene_list.AddItem(freeIDs(c_idx).ToString, freeIDs(c_idx).ToString, False)
                            End If
                        Next
                        st.Append(scene_list.Build)
                    End If

                End If
            Else
                st.Append("&nbsp;")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' Per-button manual settings are rendered only when the button is not bound to a
            ' network scene.
            If is_scene_controlled Then
            Else
                st.Append(ModDevice_ZWave_SceneController_MANUAL(zd, zNet, current_parm_val, PageName))
            End If

            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 4, Web_UI_Util.HTML_Align.LEFT, , , , , ))

            button = New Scheduler.clsJQuery.jqButton("save_sceneinfo", RM.GS("save_scene"), PageName, True)
            st.Append(button.Build())
            st.Append(Web_UI_Util.AddNBSP(4))
            button = New Scheduler.clsJQuery.jqButton("test_scene", RM.GS("save_test"), PageName, True)
            st.Append(button.Build())
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            '-=======================

            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, , , , , , ))
            ' Cooper scene controllers get an extra red note under the buttons.
            If clsZwave.IsCooperSceneController(zd) Then
                st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & RM.GS("Note") & "</font> " & RM.GS("non_scene_cap") & "<br>" & vbCrLf)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)


        Catch ex1 As Exception
            ' The exception is logged and not rethrown. st keeps whatever was appended before the
            ' failure, so the table rows may be left unclosed.
            Dim msg As String = "Exception in Z-Wave Scene Controller Config (): " & ex1.Message
            Util.LogError(msg, Nothing, "")
        End Try
    End Sub


#End Region 'Device Property View and Modification pages
End Class
End Namespace
