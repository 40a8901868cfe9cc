' Stand-in for the host server's object-store API (AZDBQuery): an ordered collection of objects,
' numbered from 1.
Public Class AZQObjectCollection
    Implements IEnumerable(Of AZQObject)

    Private ReadOnly mMembers As New List(Of AZQObject)

    Public Sub Append(member As AZQObject)
        mMembers.Add(member)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mMembers.Count
        End Get
    End Property

    Public Function Item(index As Integer) As AZQObject
        Return mMembers(index - 1)
    End Function

    Public Function IsMember(candidate As AZQObject) As Boolean
        Return mMembers.Contains(candidate)
    End Function

    ''' <summary>The first member whose attribute's first value equals value, else Nothing.</summary>
    Public Function FindMatchingObject(attributeName As String, value As Object) As AZQObject
        Return mMembers.Find(Function(member) Object.Equals(member.Attribute(attributeName).Value(), value))
    End Function

    Public Function GetEnumerator() As IEnumerator(Of AZQObject) Implements IEnumerable(Of AZQObject).GetEnumerator
        Return mMembers.GetEnumerator()
    End Function

    Private Function GetEnumeratorOfObjects() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
