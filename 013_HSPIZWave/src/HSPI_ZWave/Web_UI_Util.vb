Imports System.Text
Imports System.Web

Namespace HSPI_ZWave
''' <summary>
''' Plain HTML pieces shared by the web pages, the device config page and the event UI.
''' </summary>
Friend Module Web_UI_Util

    Friend Enum HTML_Align As Integer
        NotSet = 0
        LEFT = 1
        CENTER = 2
        RIGHT = 3
        JUSTIFY = 4
        NONE = 0
    End Enum

    Friend Enum HTML_VertAlign As Integer
        NotSet = 0
        Top = 1
        Middle = 2
        Bottom = 3
        NONE = 0
    End Enum

    Friend Enum HTML_TableAlign As Integer
        NotSet = 0
        Left = 1
        Center = 2
        Right = 3
        None = 0
    End Enum

    ''' <summary>
    ''' What a posted event control name holds: the control's own name and the unique part that
    ''' HomeSeer hands to ActionBuildUI/TriggerBuildUI, which the name carries after an underscore.
    ''' </summary>
    Friend Structure EventWebControlInfo
        Public Decoded As Boolean
        Public Name_or_ID As String
        Public Unique As String
    End Structure

    Friend Function U_Get_Control_Info(ByVal ControlName As String) As EventWebControlInfo
        Dim info As New EventWebControlInfo
        info.Name_or_ID = ""
        info.Unique = ""
        If ControlName Is Nothing Then Return info
        Dim i As Integer = ControlName.IndexOf("_"c)
        If i < 0 Then
            info.Name_or_ID = ControlName
        Else
            info.Name_or_ID = ControlName.Substring(0, i)
            info.Unique = ControlName.Substring(i)
        End If
        info.Decoded = (info.Name_or_ID <> "")
        Return info
    End Function

    Private Function Attr(ByVal Name As String, ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) Then Return ""
        Return " " & Name & "=""" & HttpUtility.HtmlAttributeEncode(Value) & """"
    End Function

    Private Function AlignAttr(ByVal Align As HTML_Align) As String
        Select Case Align
            Case HTML_Align.LEFT : Return " align=""left"""
            Case HTML_Align.CENTER : Return " align=""center"""
            Case HTML_Align.RIGHT : Return " align=""right"""
            Case HTML_Align.JUSTIFY : Return " align=""justify"""
        End Select
        Return ""
    End Function

    Private Function VAlignAttr(ByVal VAlign As HTML_VertAlign) As String
        Select Case VAlign
            Case HTML_VertAlign.Top : Return " valign=""top"""
            Case HTML_VertAlign.Middle : Return " valign=""middle"""
            Case HTML_VertAlign.Bottom : Return " valign=""bottom"""
        End Select
        Return ""
    End Function

    ''' <summary>A table; -1 (or 0 for the border) leaves an attribute out.</summary>
    Friend Function HTML_StartTable(Optional ByVal Border As Integer = 0, Optional ByVal CellPadding As Integer = -1,
                                    Optional ByVal WidthPercent As Integer = -1, Optional ByVal ID As String = "",
                                    Optional ByVal ClassName As String = "", Optional ByVal Align As HTML_TableAlign = HTML_TableAlign.NotSet,
                                    Optional ByVal CellSpacing As Integer = -1, Optional ByVal WidthPixels As Integer = -1) As String
        Dim s As New StringBuilder("<table")
        s.Append(Attr("id", ID)).Append(Attr("class", ClassName))
        If Border > 0 Then s.Append(" border=""" & Border.ToString & """")
        If CellPadding >= 0 Then s.Append(" cellpadding=""" & CellPadding.ToString & """")
        If CellSpacing >= 0 Then s.Append(" cellspacing=""" & CellSpacing.ToString & """")
        If WidthPercent > 0 Then
            s.Append(" width=""" & WidthPercent.ToString & "%""")
        ElseIf WidthPixels > 0 Then
            s.Append(" width=""" & WidthPixels.ToString & """")
        End If
        Select Case Align
            Case HTML_TableAlign.Left : s.Append(" align=""left""")
            Case HTML_TableAlign.Center : s.Append(" align=""center""")
            Case HTML_TableAlign.Right : s.Append(" align=""right""")
        End Select
        Return s.Append(">").ToString
    End Function

    Friend Function HTML_StartRow(Optional ByVal ClassName As String = "", Optional ByVal ID As String = "",
                                  Optional ByVal Align As HTML_Align = HTML_Align.NotSet, Optional ByVal Style As String = "",
                                  Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NotSet) As String
        Return "<tr" & Attr("class", ClassName) & Attr("id", ID) & AlignAttr(Align) & Attr("style", Style) & VAlignAttr(VAlign) & ">"
    End Function

    ''' <summary>A cell; TextLeft aligns it left when no other alignment is given.</summary>
    Friend Function HTML_StartCell(Optional ByVal ClassName As String = "", Optional ByVal ColSpan As Integer = 1,
                                   Optional ByVal Align As HTML_Align = HTML_Align.NotSet, Optional ByVal NoWrap As Boolean = False,
                                   Optional ByVal RowSpan As Integer = 0, Optional ByVal Style As String = "",
                                   Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NotSet, Optional ByVal WidthPercent As Integer = 0,
                                   Optional ByVal TextLeft As Boolean = False) As String
        If TextLeft AndAlso Align = HTML_Align.NotSet Then Align = HTML_Align.LEFT
        Dim s As New StringBuilder("<td")
        s.Append(Attr("class", ClassName))
        If ColSpan > 1 Then s.Append(" colspan=""" & ColSpan.ToString & """")
        If RowSpan > 1 Then s.Append(" rowspan=""" & RowSpan.ToString & """")
        s.Append(AlignAttr(Align)).Append(VAlignAttr(VAlign)).Append(Attr("style", Style))
        If WidthPercent > 0 Then s.Append(" width=""" & WidthPercent.ToString & "%""")
        If NoWrap Then s.Append(" nowrap")
        Return s.Append(">").ToString
    End Function

    Friend Function HTML_StartFont(Optional ByVal Color As String = "") As String
        Return "<font" & Attr("color", Color) & ">"
    End Function

    Friend Function HTML_Font(Optional ByVal Color As String = "", Optional ByVal Style As String = "", Optional ByVal ClassName As String = "") As String
        Return "<font" & Attr("color", Color) & Attr("style", Style) & Attr("class", ClassName) & ">"
    End Function

    Friend Function AddNBSP(Optional ByVal Count As Short = 1) As String
        Dim s As New StringBuilder
        For i As Integer = 1 To Count
            s.Append("&nbsp;")
        Next
        Return s.ToString
    End Function

    Friend Function AddHidden(ByVal Name As String, ByVal Value As String) As String
        Return "<input type=""hidden""" & Attr("id", Name) & Attr("name", Name) & " value=""" & HttpUtility.HtmlAttributeEncode(If(Value, "")) & """>"
    End Function

    ''' <summary>A checkbox that posts Value under Name when it is ticked; Disabled greys it out.</summary>
    Friend Function FormCheckBox(ByVal Label As String, ByVal Name As String, ByVal Value As String, ByVal Checked As Boolean,
                                 Optional ByVal Disabled As Boolean = False) As String
        Return "<input type=""checkbox""" & Attr("id", Name) & Attr("name", Name) & " value=""" & HttpUtility.HtmlAttributeEncode(If(Value, "")) & """" &
            If(Checked, " checked", "") & If(Disabled, " disabled", "") & ">" & If(Label, "")
    End Function

End Module
End Namespace
