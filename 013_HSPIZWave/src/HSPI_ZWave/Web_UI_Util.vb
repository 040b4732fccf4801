Imports System.Web

Namespace HSPI_ZWave

''' <summary>
''' The plug-in's HTML helpers for its pages and event UI: table, row, cell and font start tags,
''' spaces, hidden fields and check boxes, and the decoding of posted control names.
''' </summary>
Public Module Web_UI_Util

    ''' <summary>A cell's text alignment; LEFT is True, as a cell's TextLeft argument may be given.</summary>
    Friend Enum HTML_Align
        NONE = 0
        NOTSET = 0
        LEFT = -1
        CENTER = 1
        RIGHT = 2
        JUSTIFY = 3
    End Enum

    Friend Enum HTML_VertAlign
        NONE = 0
        NOTSET = 0
        TOP = 1
    End Enum

    Friend Enum HTML_TableAlign
        NONE = 0
        NOTSET = 0
    End Enum

    ''' <summary>A posted control name: Name_or_ID is the name the control was built with, before the event's unique part ("_...").</summary>
    Friend Structure EventWebControlInfo
        Dim Decoded As Boolean
        Dim Name_or_ID As String
    End Structure

    Private Function Attr(ByVal Name As String, ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) Then Return ""
        Return " " & Name & "=""" & Value & """"
    End Function

    ''' <summary>A table start; -1 (or 0 for the border) leaves a number out.</summary>
    Friend Function HTML_StartTable(Optional ByVal Border As Integer = 0, Optional ByVal CellPadding As Integer = -1, Optional ByVal WidthPercent As Integer = -1,
                                    Optional ByVal ID As String = "", Optional ByVal ClassName As String = "", Optional ByVal Align As HTML_TableAlign = HTML_TableAlign.NOTSET,
                                    Optional ByVal CellSpacing As Integer = -1, Optional ByVal WidthPixels As Integer = -1) As String
        Dim s As String = "<table" & Attr("border", If(Border > 0, Border.ToString, ""))
        If CellPadding >= 0 Then s &= Attr("cellpadding", CellPadding.ToString)
        If CellSpacing >= 0 Then s &= Attr("cellspacing", CellSpacing.ToString)
        If WidthPercent >= 0 Then
            s &= Attr("width", WidthPercent.ToString & "%")
        ElseIf WidthPixels >= 0 Then
            s &= Attr("width", WidthPixels.ToString)
        End If
        Return s & Attr("id", ID) & Attr("class", ClassName) & ">"
    End Function

    Friend Function HTML_StartRow(Optional ByVal ClassName As String = "", Optional ByVal Style As String = "", Optional ByVal Align As HTML_Align = HTML_Align.NOTSET,
                                  Optional ByVal ID As String = "", Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NOTSET) As String
        Return "<tr" & Attr("class", ClassName) & Attr("style", Style) & AlignAttr(Align) & Attr("id", ID) & VAlignAttr(VAlign) & ">"
    End Function

    Friend Function HTML_StartCell(Optional ByVal ClassName As String = "", Optional ByVal ColSpan As Integer = 1, Optional ByVal TextLeft As HTML_Align = HTML_Align.NOTSET,
                                   Optional ByVal NoWrap As Boolean = False, Optional ByVal RowSpan As Integer = 0, Optional ByVal Style As String = "",
                                   Optional ByVal VAlign As HTML_VertAlign = HTML_VertAlign.NOTSET, Optional ByVal WidthPercent As Integer = 0) As String
        Dim s As String = "<td" & Attr("class", ClassName)
        If ColSpan > 1 Then s &= Attr("colspan", ColSpan.ToString)
        If RowSpan > 1 Then s &= Attr("rowspan", RowSpan.ToString)
        s &= AlignAttr(TextLeft) & VAlignAttr(VAlign) & Attr("style", Style)
        If WidthPercent > 0 Then s &= Attr("width", WidthPercent.ToString & "%")
        If NoWrap Then s &= " nowrap"
        Return s & ">"
    End Function

    Private Function AlignAttr(ByVal Align As HTML_Align) As String
        If Align = HTML_Align.NOTSET Then Return ""
        Return Attr("align", Align.ToString.ToLower)
    End Function

    Private Function VAlignAttr(ByVal VAlign As HTML_VertAlign) As String
        If VAlign = HTML_VertAlign.NOTSET Then Return ""
        Return Attr("valign", VAlign.ToString.ToLower)
    End Function

    ''' <summary>A font start tag in a color; the caller closes it with &lt;/font&gt;.</summary>
    Friend Function HTML_StartFont(ByVal Color As String) As String
        Return "<font" & Attr("color", Color) & ">"
    End Function

    ''' <summary>A font start tag with color, style and CSS class; the caller closes it with &lt;/font&gt;.</summary>
    Friend Function HTML_Font(Optional ByVal Color As String = "", Optional ByVal Style As String = "", Optional ByVal ClassName As String = "") As String
        Return "<font" & Attr("color", Color) & Attr("style", Style) & Attr("class", ClassName) & ">"
    End Function

    Friend Function AddNBSP(Optional ByVal Count As Integer = 1) As String
        Return String.Concat(Enumerable.Repeat("&nbsp;", Math.Max(Count, 0)))
    End Function

    Friend Function AddHidden(ByVal Name As String, ByVal Value As String) As String
        Return "<input type=""hidden"" id=""" & Name & """ name=""" & Name & """ value=""" & HttpUtility.HtmlAttributeEncode(Value) & """>"
    End Function

    ''' <summary>A check box that posts Value under Name when ticked, with its label after it.</summary>
    Friend Function FormCheckBox(ByVal Label As String, ByVal Name As String, ByVal Value As String, ByVal Checked As Boolean, ByVal AutoPostBack As Boolean) As String
        Return "<input type=""checkbox"" id=""" & Name & """ name=""" & Name & """ value=""" & HttpUtility.HtmlAttributeEncode(Value) & """" &
               If(Checked, " checked", "") & If(AutoPostBack, " onchange=""this.form.submit()""", "") & ">" & HttpUtility.HtmlEncode(Label)
    End Function

    ''' <summary>
    ''' Decodes the name of a posted event control, built as the control's name followed by the
    ''' event's unique part: Name_or_ID is the part before the first "_". Not decoded when that
    ''' part is empty.
    ''' </summary>
    Friend Function U_Get_Control_Info(ByVal ControlName As String) As EventWebControlInfo
        Dim info As New EventWebControlInfo With {.Name_or_ID = ""}
        If String.IsNullOrEmpty(ControlName) Then Return info
        Dim i As Integer = ControlName.IndexOf("_"c)
        info.Name_or_ID = If(i < 0, ControlName, ControlName.Substring(0, i))
        info.Decoded = info.Name_or_ID <> ""
        Return info
    End Function

End Module
End Namespace
