Namespace Classes
''' <summary>
''' Values kept by key in the order they were added. Adding under a key that is already there replaces
''' its value. A number indexes the keys from 0, which is how action and trigger names are read back.
''' </summary>
<Serializable()>
Public Class hsCollection
    Private ReadOnly Values As New Dictionary(Of String, Object)
    Private ReadOnly Order As New List(Of String)

    Public Sub Add(ByVal value As Object, ByVal key As String)
        If Not Values.ContainsKey(key) Then Order.Add(key)
        Values(key) = value
    End Sub

    Public Sub Remove(ByVal key As String)
        Values.Remove(key)
        Order.Remove(key)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Order.Count
        End Get
    End Property

    ''' <summary>
    ''' A copy, so a caller may remove entries while it loops over the keys.
    ''' </summary>
    Public ReadOnly Property Keys As List(Of String)
        Get
            Return New List(Of String)(Order)
        End Get
    End Property

    Default Public Property Item(ByVal key As String) As Object
        Get
            If Values.ContainsKey(key) Then Return Values(key)
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Add(value, key)
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return Order(index)
        End Get
    End Property
End Class

''' <summary>
''' The saved settings of one event trigger, keyed by control name.
''' </summary>
<Serializable()>
Public Class trigger
    Inherits hsCollection
End Class

''' <summary>
''' The saved settings of one event action, keyed by control name.
''' </summary>
<Serializable()>
Public Class action
    Inherits hsCollection
End Class
End Namespace
