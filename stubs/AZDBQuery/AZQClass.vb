' Stand-in for the host server's object-store API (AZDBQuery): a class of the store's schema.
Public Class AZQClass
    Private ReadOnly mParent As AZQClass
    Private ReadOnly mStore As AZQObjectStore

    Friend Sub New(name As String, parent As AZQClass, store As AZQObjectStore)
        Me.Name = name
        mParent = parent
        mStore = store
    End Sub

    Public ReadOnly Property Name As String

    Friend Function IsA(className As String) As Boolean
        Return Name = className OrElse (mParent IsNot Nothing AndAlso mParent.IsA(className))
    End Function

    ''' <summary>Every object of this class or of a class derived from it, in OID order.</summary>
    Public Function Members() As AZQObjectCollection
        Dim found As New AZQObjectCollection
        For Each member As AZQObject In mStore.AllObjects
            If member.Class.IsA(Name) Then found.Append(member)
        Next
        Return found
    End Function

    Public Function CreateIDWFObjectForCopy(source As AZQObject) As AZQObject
        Dim copy As AZQObject = mStore.CreateObject(Name)
        copy.IDWFCopyAttributes(source)
        Return copy
    End Function
End Class
