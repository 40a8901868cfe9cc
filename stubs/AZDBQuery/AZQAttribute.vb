' Stand-in for the host server's object-store API (AZDBQuery): an attribute, a list of values
' numbered from 1. An argument passed as Type.Missing counts as not given.
Public Class AZQAttribute
    Private ReadOnly mValues As New List(Of Object)
    Private ReadOnly mHolder As AZQObject

    Friend Sub New(name As String, holder As AZQObject)
        Me.Name = name
        mHolder = holder
    End Sub

    Friend ReadOnly Property Name As String

    Private Shared Function Given(argument As Object) As Boolean
        Return argument IsNot Nothing AndAlso argument IsNot Type.Missing
    End Function

    ''' <summary>The value at index (1 when none is given), DBNull.Value where there is none.
    ''' Writing with no index makes the value the only one.</summary>
    Public Property Value(Optional index As Object = Nothing, Optional flag As Object = Nothing) As Object
        Get
            Dim position As Integer = If(Given(index), CInt(index), 1)
            If position < 1 OrElse position > mValues.Count OrElse mValues(position - 1) Is Nothing Then Return DBNull.Value
            Return mValues(position - 1)
        End Get
        Set(newValue As Object)
            If Given(index) Then
                mValues(CInt(index) - 1) = newValue
            Else
                mValues.Clear()
                mValues.Add(newValue)
            End If
        End Set
    End Property

    Public Function HasValue(Optional index As Object = Nothing) As Boolean
        If Not Given(index) Then Return mValues.Count > 0
        Return Not DBNull.Value.Equals(Value(index))
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return mValues.Count
        End Get
    End Property

    ''' <summary>Adds the value at the end. The store keeps Folders as the inverse of Contents.</summary>
    Public Sub Append(newValue As Object)
        mValues.Add(newValue)
        If Name = "Contents" AndAlso TypeOf newValue Is AZQObject Then
            CType(newValue, AZQObject).Attribute("Folders").Append(mHolder)
        End If
    End Sub

    Public Sub AppendValue(newValue As Object, Optional flag As Object = Nothing, Optional more As Object = Nothing)
        Append(newValue)
    End Sub

    Friend Function Holds(candidate As Object) As Boolean
        Return mValues.Contains(candidate)
    End Function

    Friend Function HoldsObjects() As Boolean
        Return mValues.Exists(Function(held) TypeOf held Is AZQObject)
    End Function

    Friend Sub ReplaceWith(source As AZQAttribute)
        mValues.Clear()
        mValues.AddRange(source.mValues)
    End Sub
End Class
