' Stand-in for the host server's object-store API (AZDBQuery): the objects of one store, kept in
' memory and numbered from 1001.
Public Class AZQObjectStore
    Private ReadOnly mObjects As New SortedDictionary(Of Integer, AZQObject)
    Private mNextOID As Integer = 1001

    Friend ReadOnly Property Classes As AZQClassStore

    Friend Sub New()
        Classes = New AZQClassStore(Me)
    End Sub

    Friend ReadOnly Property AllObjects As IEnumerable(Of AZQObject)
        Get
            Return mObjects.Values
        End Get
    End Property

    Public Function CreateObject(className As String) As AZQObject
        Dim objectClass As AZQClass = Classes.FindClass(className)
        If objectClass Is Nothing Then Throw New ArgumentException("No class " & className & " in the schema")
        Dim created As New AZQObject(mNextOID, objectClass)
        mObjects.Add(created.OID, created)
        mNextOID += 1
        Return created
    End Function

    Public Function ObjectExists(oid As Integer) As Boolean
        Return mObjects.ContainsKey(oid)
    End Function

    Public Function FindObject(oid As Integer) As AZQObject
        Dim found As AZQObject = Nothing
        mObjects.TryGetValue(oid, found)
        Return found
    End Function
End Class
