Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' search conditions on named fields, kept in the order they are added
    ''' </summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of (Field As String, Comparison As String, Value As Object, Conjunction As String))

        Public Sub Add(ByVal Field As String, ByVal Comparison As String, ByVal Value As Object, ByVal Conjunction As String)
            Items.Add((Field, Comparison, Value, Conjunction))
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

End Namespace
