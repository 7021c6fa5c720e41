' Stand-in for Windows' scripting runtime Dictionary (ProgId "Scripting.Dictionary"), which
' CreateObject makes in LoginToGSTPortal. Only the members the library calls: Add, Keys, Items,
' Item and Count. Keys and Items come back in the order they were added, as arrays.
Public Class Dictionary
    Private ReadOnly m_Keys As New List(Of Object)
    Private ReadOnly m_Items As New List(Of Object)

    Public Sub Add(ByVal Key As Object, ByVal Item As Object)
        If IndexOf(Key) >= 0 Then Throw New ArgumentException("This key is already associated with an element of this collection")
        m_Keys.Add(Key)
        m_Items.Add(Item)
    End Sub

    Public Function Keys() As Object()
        Return m_Keys.ToArray()
    End Function

    Public Function Items() As Object()
        Return m_Items.ToArray()
    End Function

    Default Public ReadOnly Property Item(ByVal Key As Object) As Object
        Get
            Dim i = IndexOf(Key)
            If i < 0 Then Return Nothing
            Return m_Items(i)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_Keys.Count
        End Get
    End Property

    Private Function IndexOf(ByVal Key As Object) As Integer
        Return m_Keys.FindIndex(Function(k) Object.Equals(k, Key))
    End Function
End Class
