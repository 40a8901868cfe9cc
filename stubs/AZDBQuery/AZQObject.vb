' Stand-in for the host server's object-store API (AZDBQuery): an object of the store and its
' named attributes.
Public Class AZQObject
    Private ReadOnly mAttributes As New Dictionary(Of String, AZQAttribute)

    Friend Sub New(oid As Integer, objectClass As AZQClass)
        Me.OID = oid
        Me.Class = objectClass
    End Sub

    Public ReadOnly Property OID As Integer

    Public ReadOnly Property [Class] As AZQClass

    Public Function IsDerivedFrom(className As String) As Boolean
        Return [Class].IsA(className)
    End Function

    Public Function DisplayName() As String
        For Each name As String In {"FolderName", "ItemNumber", "DocumentName"}
            If Attribute(name).HasValue() Then Return CStr(Attribute(name).Value())
        Next
        Return [Class].Name & " " & OID
    End Function

    ''' <summary>The attribute of that name, made empty on first use.</summary>
    Public Function Attribute(name As String, Optional flag As Object = Nothing) As AZQAttribute
        Dim found As AZQAttribute = Nothing
        If Not mAttributes.TryGetValue(name, found) Then
            found = New AZQAttribute(name, Me)
            mAttributes.Add(name, found)
        End If
        Return found
    End Function

    Public Sub IDWFSetReferences(other As AZQObject)
        If Not Attribute("References").Holds(other) Then Attribute("References").Append(other)
    End Sub

    ''' <summary>Copies each attribute of source that holds values and no object, replacing ours.</summary>
    Public Sub IDWFCopyAttributes(source As AZQObject)
        For Each sourceAttribute As AZQAttribute In source.mAttributes.Values
            If sourceAttribute.Count > 0 AndAlso Not sourceAttribute.HoldsObjects() Then
                Attribute(sourceAttribute.Name).ReplaceWith(sourceAttribute)
            End If
        Next
    End Sub

    Public Sub IDWFSetInternalAssociations(source As AZQObject, associationObjects As AZQObjectCollection, Optional flag As Object = Nothing)
        ShowCopiesOf(source, associationObjects)
    End Sub

    Public Sub IDWFSetSharedAssociations(source As AZQObject, associationObjects As AZQObjectCollection)
        ShowCopiesOf(source, associationObjects)
    End Sub

    ''' <summary>
    ''' For each object that source shows, shows the first association object that references it
    ''' or that it references.
    ''' </summary>
    Private Sub ShowCopiesOf(source As AZQObject, associationObjects As AZQObjectCollection)
        Dim shown As AZQAttribute = source.Attribute("Items")
        For index As Integer = 1 To shown.Count
            Dim item As AZQObject = TryCast(shown.Value(index), AZQObject)
            If item Is Nothing Then Continue For
            For Each candidate As AZQObject In associationObjects
                If candidate.Attribute("References").Holds(item) OrElse item.Attribute("References").Holds(candidate) Then
                    If Not Attribute("Items").Holds(candidate) Then Attribute("Items").Append(candidate)
                    Exit For
                End If
            Next
        Next
    End Sub

    Public Function IDWFRetrieveObjectOrContainer() As AZQObject
        Dim references As AZQAttribute = Attribute("References")
        For index As Integer = 1 To references.Count
            If TypeOf references.Value(index) Is AZQObject Then Return CType(references.Value(index), AZQObject)
        Next
        Return Nothing
    End Function
End Class
