' Renders HTML table rows for Z-Wave networks that have no active interfaces. One function covers
' a network with nothing tied to it, and the other covers a network that still has database
' objects. Both build the same seven-column row: the GetFriendly result for the network, the raw
' network string, a red explanation spanning four columns, and a cell with the removal buttons.
' Removal takes two steps: once the shared NetRemoveConfirmed collection holds the network, the
' row adds a confirmation prompt and a cancel button. Any exception is logged and replaced by a
' single error row of the same width.
Imports System.Linq
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

#Region "Page Variables"

#End Region

    ''' <summary>
    ''' Returns an empty string for a null or whitespace-only network string, so no row is produced
    ''' for it at all.
    ''' </summary>
    Private Function GetConfiguredNetworks_TrulyOrphanedNetwork(ByRef Net As String) As String
        If (Net Is Nothing) Then Return ""
        If (String.IsNullOrEmpty(Net.Trim())) Then Return ""

        Dim stb As New StringBuilder

        Try
            ' The column spans add up to seven (1 + 1 + 4 + 1), which is the span the error row
            ' below uses for its single cell.
            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            stb.Append(Globals.DM.GetFriendly(Net))
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            stb.Append(Net)
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT) & vbCrLf)
            stb.Append(HTML_StartFont("#FF0000"))
            stb.Append("This network has no active interfaces enabled for it, and it has no objects or<br>" & vbCrLf)
            stb.Append(" HomeSeer devices tied to it. If this network will not be used again, please<br>" & vbCrLf)
            stb.Append(" use the functions at the end to remove this network and all associated<br>" & vbCrLf)
            stb.Append(" network data. (Restart the plug-in after removing the interface before<br>" & vbCrLf)
            stb.Append(" attempting the removal.)")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            ' The network string is embedded in the button id, so each row's Remove button is
            ' distinct; the button is the same whether or not a removal is pending, only the text
            ' around it changes.
            Dim DeleteNetButton As New clsJQuery.jqButton("DeleteNet_" + Net, "Remove Network", Me.PageName, True)
            ' When NetRemoveConfirmed is Nothing or lacks this network, only the Remove button
            ' shows; once it contains the network, a red confirmation prompt is placed before the
            ' button.
            If (Not NetRemoveConfirmed Is Nothing AndAlso NetRemoveConfirmed.Contains(Net)) Then
                stb.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                stb.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                stb.Append("</b></font>" & vbCrLf)
            End If
            stb.Append(DeleteNetButton.Build)
            stb.Append(" ")
            ' The cancel button is offered only while a removal is pending for this network, and
            ' its id is built from the same network string as the Remove button.
            If (Not NetRemoveConfirmed Is Nothing AndAlso NetRemoveConfirmed.Contains(Net)) Then
                Dim CancelDeleteButton As New clsJQuery.jqButton("CancelNet_" + Net, "Cancel Remove", Me.PageName, True)
                stb.Append(CancelDeleteButton.Build)
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        Catch ex As Exception
            ' After logging, a fresh builder replaces the partly written one, so the output holds
            ' no half-built row with unclosed cells.
            Util.LogError("Exception rendering information on a Z-Wave network that has no active interfaces: " + ex.Message, Nothing, "")

            stb = New StringBuilder()
            stb.Append(HTML_StartRow() & vbCrLf)
            ' A single cell spanning seven columns keeps the error row as wide as a normal row.
            stb.Append(HTML_StartCell("tablecell", 7, HTML_Align.CENTER) & vbCrLf)
            stb.Append(HTML_StartFont("#FF0000") + vbCrLf)
            stb.Append("Exception rendering information on an orphaned Z-Wave network: " + ex.Message)
            stb.Append("</font>" + vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        End Try
    End Function

    ''' <summary>
    ''' Uses the same guards and layout as the function above, and Count appears only in the text;
    ''' for example, a Count of 12 renders "there are 12 Z-Wave database objects".
    ''' </summary>
    Private Function GetConfiguredNetworks_OrphanedNetworkDevices(ByRef Net As String, ByVal Count As Integer) As String
        If (Net Is Nothing) Then Return ""
        If (String.IsNullOrEmpty(Net.Trim())) Then Return ""

        Dim stb As New StringBuilder

        Try
            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            stb.Append(Globals.DM.GetFriendly(Net))
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            stb.Append(Net)
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.LEFT) & vbCrLf)
            stb.Append(HTML_StartFont("#FF0000"))
            stb.Append("This network has no active interfaces enabled for it, has no HomeSeer devices<br>" & vbCrLf)
            stb.Append(" in it, but there are " & Count.ToString & " Z-Wave database objects associated with it.<br>" & vbCrLf)
            stb.Append(" If this network will not be used again, please use the function at the right to remove<br>" & vbCrLf)
            stb.Append(" this network and all associated network data.")
            stb.Append("</td>" & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.CENTER) & vbCrLf)
            Dim DeleteNetButton As New clsJQuery.jqButton("DeleteNet_" + Net, "Remove Network", Me.PageName, True)
            ' Uses the same two-step confirmation as the truly orphaned case, keyed on the network
            ' string.
            If (Not NetRemoveConfirmed Is Nothing AndAlso NetRemoveConfirmed.Contains(Net)) Then
                stb.Append(HTML_StartFont("#FF0000") & "<b>" & vbCrLf)
                stb.Append("Click Again to Confirm<br>" & vbCrLf & vbCrLf)
                stb.Append("</b></font>" & vbCrLf)
            End If
            stb.Append(DeleteNetButton.Build)
            stb.Append(" ")
            If (Not NetRemoveConfirmed Is Nothing AndAlso NetRemoveConfirmed.Contains(Net)) Then
                Dim CancelDeleteButton As New clsJQuery.jqButton("CancelNet_" + Net, "Cancel Remove", Me.PageName, True)
                stb.Append(CancelDeleteButton.Build)
            End If
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        Catch ex As Exception
            Util.LogError("Exception rendering information on a Z-Wave network that has no active interfaces: " + ex.Message, Nothing, "")

            ' Discards any partial output and emits one full-width error row, matching the other
            ' function's fallback.
            stb = New StringBuilder()
            stb.Append(HTML_StartRow() & vbCrLf)
            stb.Append(HTML_StartCell("tablecell", 7, HTML_Align.CENTER) & vbCrLf)
            stb.Append(HTML_StartFont("#FF0000") + vbCrLf)
            stb.Append("Exception rendering information on an orphaned Z-Wave network: " + ex.Message)
            stb.Append("</font>" + vbCrLf)
            stb.Append("</td>" & vbCrLf)
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            Return stb.ToString
        End Try
    End Function
End Class
End Namespace
