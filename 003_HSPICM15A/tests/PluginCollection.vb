Imports System.IO
Imports System.Threading
Imports HomeSeer3.StandIn
Imports Xunit

' What the HS3 plug-ins' test projects (003, 007, 008, 013) share, linked into each: the one plug-in
' run (each project's PluginFixture) that all its tests use, how the plug-in's own Main is started
' on the stand-in host in this process, and waiting until an answer is there.

Partial Public Class PluginFixture
    ''' <summary>Runs the plug-in's own Main on a background thread and returns the stand-in host once the plug-in of that name has connected.</summary>
    Public Shared Function StartMain(ByVal plugin As Type, ByVal name As String) As StandInHost
        Console.SetIn(New StringReader(""))
        Dim main As New Thread(Sub()
                                   Try
                                       plugin.Assembly.EntryPoint.Invoke(Nothing, Nothing)
                                   Catch ex As Exception
                                       Console.WriteLine(ex.ToString())
                                   End Try
                               End Sub)
        main.IsBackground = True
        main.Start()
        Return WaitFor(Function() If(StandInHost.Current IsNot Nothing AndAlso StandInHost.Current.PluginName = name, StandInHost.Current, Nothing))
    End Function

    ''' <summary>Asks until the answer is there; the host's device list may change while it is read.</summary>
    Public Shared Function WaitFor(Of T)(ByVal found As Func(Of T), Optional ByVal seconds As Integer = 15) As T
        Dim until As Date = Now.AddSeconds(seconds)
        Dim result As T = Nothing
        Do
            Try
                result = found()
            Catch ex As InvalidOperationException
                result = Nothing
            End Try
            If result IsNot Nothing AndAlso Not result.Equals(False) Then Return result
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Function
End Class

<CollectionDefinition("plugin")>
Public Class PluginCollection
    Implements ICollectionFixture(Of PluginFixture)
End Class

<Collection("plugin")>
Partial Public Class PluginTests
    Private ReadOnly f As PluginFixture

    Public Sub New(ByVal fixture As PluginFixture)
        f = fixture
    End Sub
End Class
