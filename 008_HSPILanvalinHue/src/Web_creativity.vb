Imports HomeSeerAPI
Imports System.Data.SQLite
Partial Public Class Web_creativity
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Private TimerEnabled As Boolean


    Dim lbList As New Collection
    ''' <summary>
    ''' Nothing until assigned; check before use.
    ''' </summary>
    Private ddTable As DataTable = Nothing
    Private LightKeys As New List(Of String)
    Private SelectedLightSnapShot As String = ""

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Web_creativity" /> class.
    ''' </summary>
    ''' <param name="pagename">The pagename.</param>
    Public Sub New(ByVal pagename As String)
        ' MyBase.New must come first; the base page builder receives the page name.
        MyBase.New(pagename)

    End Sub

End Class
