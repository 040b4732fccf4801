' Plain data holders for the Hue integration: a bridge rule with its conditions and actions, a
' bridge call result, a queued PUT request and per-light usage statistics. A Rule holds lists of
' RuleCondition and RuleAction, and each RuleAction carries a RuleCommand body that extends
' StateSet with sensor-related fields. CommandQueuePUT tags a URL and its payload with an
' ApiSubTypes value. LightsUsage keeps running on-time totals and reports them in hours or as
' readable text.
Imports Newtonsoft.Json.Linq
Friend Class Energy
    Friend ID As String
    Friend BridgeSerial As String
    Friend StateOn As Boolean
    Friend [Switch] As Boolean
End Class

<Serializable()>
Class Rule
    Public actions As List(Of RuleAction) = Nothing
    Public conditions As List(Of RuleCondition) = Nothing
    Public created As String = Nothing
    Public creationtime As String = Nothing
    Public etag As String = Nothing
    Public lasttriggered As String = Nothing
    Public name As String = Nothing
    Public owner As String = Nothing
    Public periodic As Integer? = Nothing
    Public status As String = Nothing
    Public timestriggered As String = Nothing

End Class
<Serializable()>
Friend Class RuleCondition
    Public address As String
    Public [operator] As String
    Public value As String
End Class

<Serializable()>
Friend Class RuleAction
    Public address As String = Nothing
    Public method As String = Nothing
    ''' <summary>
    ''' Each action starts with an empty RuleCommand, so body is never Nothing unless it is
    ''' reassigned.
    ''' </summary>
    Public body As RuleCommand = New RuleCommand()
End Class

<Serializable()>
Friend NotInheritable Class RuleCommand
    Inherits StateSet
    ''' <summary>
    ''' Nullable types let unset fields stay Nothing instead of defaulting to 0 or False.
    ''' </summary>
    Public buttonevent As Integer?
    Public status As String
    Public flag As Boolean?
    Public humidity As Integer?
    Public temperature As Integer?
    Public presence As Boolean?
    Public open As Boolean?

    Private body As RuleCommand

    ''' <summary>
    ''' The body is stored only when one is passed; otherwise the private field stays Nothing.
    ''' </summary>
    Public Sub New(Optional body As RuleCommand = Nothing)
        If body IsNot Nothing Then
            Me.body = body
        End If
    End Sub

End Class

<Serializable()>
Class JsonResultDetail
    Public Property [error] As _Error
    Public Property success As success
    ReadOnly Property Ok As Boolean
        Get
            ' Ok is True exactly when error is Nothing; success is not checked.
            Return If(IsNothing([error]), True, False)
        End Get
    End Property
End Class

Class success
    Public id As String
End Class

Class CommandQueuePUT
    Friend type As LanvalinEnums.ApiSubTypes
    Friend url As String
    Friend StateSet As Object
    Friend Rule As Rule
    Friend Other As Object
End Class
<Serializable()>
Class LightsUsage
    ''' <summary>
    ''' LastOn and LastOff default to the moment of construction, and PurchaseDate defaults to today
    ''' at midnight.
    ''' </summary>
    Friend LastOn As Date = Now
    Friend LastOff As Date = Now
    Friend TotalTimeOn As TimeSpan = New TimeSpan(0, 0, 0, 0, 0)
    Friend TotalSwitches As Integer = 0
    Friend HoursOnBefore As Integer = 0
    Friend PurchaseDate As Date = Now.Date
    Friend Currentstate As Boolean = False
    Friend ReadOnly Property Usage As Double
        Get
            ' Adds HoursOnBefore to the measured TotalTimeOn, so 1h30m plus 10 gives 11.5 hours,
            ' rounded to one decimal.
            Dim val As TimeSpan = TotalTimeOn.Add(TimeSpan.FromHours(HoursOnBefore))
            Return Math.Round(val.TotalHours, 1)
        End Get
    End Property
    Friend ReadOnly Property UsageDays As String
        Get
            Dim val As TimeSpan = TotalTimeOn.Add(TimeSpan.FromHours(HoursOnBefore))
            ' Days holds whole days and Hours only the 0 to 23 remainder, so 26.5 hours reads "1
            ' Days, 2 Hours, 30 Minutes and 0 seconds".
            Return val.Days & " Days, " & val.Hours & " Hours, " & val.Minutes & " Minutes and " & val.Seconds & " seconds"
        End Get
    End Property
End Class
