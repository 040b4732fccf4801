' Serializable reply objects: JsonResponse carries a Boolean result and a text response, and the
' two subclasses add run-status fields or a Unique string. Each constructor sets only the fields
' it takes, and the rest keep their defaults of False or Nothing.
Namespace HSPI_ZWave
Module Classes_JsonResponse

    <Serializable()>
    Public Class JsonResponse
        Public Result As Boolean
        Public Response As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Leaves Result False; New(True) likewise leaves Response as Nothing.
        ''' </summary>
        Public Sub New(responseValue As String)
            Response = responseValue
        End Sub

        Public Sub New(resultValue As Boolean)
            Result = resultValue
        End Sub

    End Class

    <Serializable()>
    Public Class JsonResponseStatus
        Inherits JsonResponse

        Public IsRunning As Boolean
        Public Success As Boolean
        Public Log As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The summary goes to both Response, through the base constructor, and Log, so the two
        ''' hold the same text.
        ''' </summary>
        Public Sub New(responseSummary As String, running As Boolean, succeeded As Boolean)
            MyBase.New(responseSummary)
            Success = succeeded
            IsRunning = running
            Log = responseSummary
        End Sub

    End Class


    <Serializable()>
    Public Class AddInterfaceResponse
        Inherits JsonResponse

        Public Unique As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unique is not set here and must be assigned afterward.
        ''' </summary>
        Public Sub New(responseValue As String)
            MyBase.New(responseValue)

        End Sub
    End Class

End Module
End Namespace
