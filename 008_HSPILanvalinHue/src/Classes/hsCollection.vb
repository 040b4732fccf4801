Namespace Classes
    ''' <summary>
    ''' Values under string keys, kept in the order they were first added. Scenes, actions and
    ''' triggers are stored with BinaryFormatter, hence Serializable.
    ''' </summary>
    <Serializable()> Public Class hsCollection
        Private ReadOnly Items As New Dictionary(Of String, Object)
        Private ReadOnly Order As New List(Of String)

        ''' <summary>
        ''' A value under a key already present replaces the old one.
        ''' </summary>
        Public Sub Add(ByVal value As Object, ByVal key As String)
            If Not Items.ContainsKey(key) Then Order.Add(key)
            Items(key) = value
        End Sub

        Public Sub Remove(ByVal key As String)
            Items.Remove(key)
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

        ''' <summary>
        ''' The values in key order.
        ''' </summary>
        Public ReadOnly Property Values As List(Of Object)
            Get
                Return Order.ConvertAll(Function(k) Items(k))
            End Get
        End Property

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return Items.ContainsKey(key)
        End Function

        Public Sub Clear()
            Items.Clear()
            Order.Clear()
        End Sub

        ''' <summary>
        ''' A missing key reads as Nothing.
        ''' </summary>
        Default Public Property Item(ByVal key As String) As Object
            Get
                Dim value As Object = Nothing
                Items.TryGetValue(key, value)
                Return value
            End Get
            Set(ByVal value As Object)
                Add(value, key)
            End Set
        End Property

        ''' <summary>
        ''' The key at a place in the order, counted from 0.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return Order(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The settings of one event action, stored in the event's DataIn.
    ''' </summary>
    <Serializable()> Public Class action
        Inherits hsCollection
    End Class

    ''' <summary>
    ''' The settings of one event trigger, stored in the event's DataIn.
    ''' </summary>
    <Serializable()> Public Class trigger
        Inherits hsCollection
    End Class
End Namespace
