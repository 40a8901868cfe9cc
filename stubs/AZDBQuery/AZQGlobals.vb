' Stand-in for the host server's object-store API (AZDBQuery): a session on one in-memory store,
' with the messages that the server would show its user.
Public Class AZQGlobals
    Private ReadOnly mObjectStore As New AZQObjectStore
    Private ReadOnly mSession As New AZQApplicationSession
    Private ReadOnly mMessages As New List(Of String)

    Public Sub New(discipline As String)
        mSession.Discipline = discipline
    End Sub

    Public ReadOnly Property ObjectStore As AZQObjectStore
        Get
            Return mObjectStore
        End Get
    End Property

    Public ReadOnly Property ClassStore As AZQClassStore
        Get
            Return mObjectStore.Classes
        End Get
    End Property

    Public ReadOnly Property CurrentSession As AZQApplicationSession
        Get
            Return mSession
        End Get
    End Property

    Public ReadOnly Property Messages As IReadOnlyList(Of String)
        Get
            Return mMessages
        End Get
    End Property

    Public Function NewObjectCollection() As AZQObjectCollection
        Return New AZQObjectCollection
    End Function

    Public Sub SendErrorMessage(text As String)
        Send("error: " & text)
    End Sub

    Public Sub SendStatusMessage(text As String)
        Send("status: " & text)
    End Sub

    Private Sub Send(line As String)
        mMessages.Add(line)
        Console.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Copies each document and every object that it shows in Items; the document's copy shows the
    ''' copies. Returns one row a copy: the copy's OID, then the OID of the document it came from.
    ''' </summary>
    Public Function DataOnDocument(documents As Object(), flag As Boolean) As Array
        Dim rows As New List(Of Integer())
        For Each document As AZQObject In documents
            Dim documentCopy As AZQObject = document.Class.CreateIDWFObjectForCopy(document)
            rows.Add({documentCopy.OID, document.OID})
            Dim items As AZQAttribute = document.Attribute("Items")
            For index As Integer = 1 To items.Count
                Dim shown As AZQObject = TryCast(items.Value(index), AZQObject)
                If shown IsNot Nothing Then
                    Dim shownCopy As AZQObject = shown.Class.CreateIDWFObjectForCopy(shown)
                    documentCopy.Attribute("Items").Append(shownCopy)
                    rows.Add({shownCopy.OID, document.OID})
                End If
            Next
        Next
        Dim vector(rows.Count - 1, 1) As Integer
        For row As Integer = 0 To rows.Count - 1
            vector(row, 0) = rows(row)(0)
            vector(row, 1) = rows(row)(1)
        Next
        Return vector
    End Function
End Class
