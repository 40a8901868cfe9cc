''' <summary>
''' Releases a set of items into folders for a server-side release operation. The constructor builds
''' a ReleaseMethod from the caller's object, server and arguments, and Release asks it to validate
''' before taking the releasable items, a map from object ids to folder indexes, and the folder
''' list. ReleaseData gathers the document items and asks the server for a two-column id table about
''' them. Two matching passes then pair released items with stored objects by class name and by
''' trimmed ItemNumber or DocumentName, and add major equipment to the Contents of every folder its
''' map entry names. Release must run first, because it fills the shared fields that the later steps
''' read.
''' </summary>
Public Class ReleaseDataVisible
    Implements IDisposable
    Private mRelease As ReleaseMethod = Nothing
    Private mItems As AZDBQuery.AZQObjectCollection = Nothing
    Private mLists As AZDBQuery.AZQObjectCollection = Nothing
    ''' <summary>
    ''' Keyed by an object id; each value is a collection of indexes into mLists, and it is read as
    ''' an ArrayList.
    ''' </summary>
    Private mMap As IDictionary = Nothing
    Private mServer As AZDBQuery.AZQGlobals = Nothing
    ''' <summary>
    ''' Holds the folder index list from the most recent map lookup; all three filing steps
    ''' overwrite it.
    ''' </summary>
    Private mdfolderindexList As ArrayList
    ''' <summary>
    ''' Two-dimensional table from DataOnDocument; the first column holds a stored object's id, and
    ''' the next column holds the id used as the mMap key.
    ''' </summary>
    Private marrObjectDoc As Array = Nothing
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPArray)>
    Private DataOnDocumentDocs() As Array
    Private disposedValue As Boolean = False

    Sub New(ByRef self As AZDBQuery.AZQObject, ByRef server As AZDBQuery.AZQGlobals, ByRef arguments As Array)
        mRelease = New ReleaseMethod(self, server, arguments)
        mServer = server
    End Sub

    ''' <summary>
    ''' Only drops references to the table and the index list; disposedValue is set even when
    ''' disposing is False, so a later call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                marrObjectDoc = Nothing
                mdfolderindexList = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Release()
        Try
            ' Each check below reports a message through the server and returns without raising,
            ' so callers see no exception for these cases.
            If mRelease.IsValidReleaseItem = False Then
                mServer.SendErrorMessage("No releasable equipment, datasheets, summary sheets, or diagrams were found.")
                Return
            End If

            If mRelease.HasReleaseDocumentRootFolder = False Then
                mServer.SendErrorMessage("The ""Release Document and Data"" folder is not found.")
                Return
            End If

            If Not mRelease.gettingReleaseStuffSuccess() Then
                mServer.SendErrorMessage("Can not find Releaseable Object in Server Object Store")
                Return
            End If

            mItems = mRelease.ReleasableItem
            mMap = mRelease.FolderMap
            mLists = mRelease.FolderList

            ' All three collections must be non-empty, because the filing steps index mLists with
            ' values looked up in mMap.
            If mItems.Count <= 0 OrElse mLists.Count <= 0 OrElse mMap.Count <= 0 Then
                mServer.SendErrorMessage("Nothing to be released.")
                Return
            End If
            ReleaseData()
        Catch ex As Exception
            ' Any failure, including one from ReleaseData, is rethrown with a prefix, and only the
            ' original message text is kept.
            Throw New Exception("IDWFService-ReleaseDataVisible Release Error " + ex.Message)
        End Try
    End Sub

    Public Sub ReleaseData()
        Dim oDoc() As Object = Nothing
        Dim oItem As AZDBQuery.AZQObject = Nothing
        Dim oDocAtt As AZDBQuery.AZQAttribute = Nothing
        Dim boolHasDocument As Boolean = False
        Dim iDocCount As Integer = 0
        Try
            For Each oItem In mItems
                If oItem.IsDerivedFrom("Document") Then
                    iDocCount = iDocCount + 1
                    boolHasDocument = True
                    ' Grows the array by one slot per document; for example, the third document
                    ' makes iDocCount 3 and is stored at index 2.
                    ReDim Preserve oDoc(iDocCount - 1)
                    oDoc(iDocCount - 1) = oItem
                    ' Clears the "Dirty" flag, when the attribute exists, before the documents are
                    ' sent to the server.
                    oDocAtt = oItem.Attribute("Dirty", 0)
                    If Not oDocAtt Is Nothing Then
                        oDocAtt.Value() = False
                    End If
                End If
            Next
            ' The table is fetched only when at least one document was found; otherwise
            ' marrObjectDoc stays Nothing, and the flag below stops both later steps from reading
            ' it.
            If iDocCount > 0 Then marrObjectDoc = mServer.DataOnDocument(oDoc, True)
            FindCounterpartInCopyVector(boolHasDocument)
            If boolHasDocument Then
                CopyObjectForOnlyDocRelease()
            End If
        Catch ex As Exception
            Throw New Exception("ReleaseDataVisible ReleaseData Error " + ex.Message)
        End Try
    End Sub

    Private Sub FindCounterpartInCopyVector(ByVal bDoc As Boolean)
        Dim oCopy As AZDBQuery.AZQObject = Nothing
        Dim iCount As Integer = 0
        Dim oOrig As AZDBQuery.AZQObject = Nothing
        Dim oObj As AZDBQuery.AZQObject = Nothing
        Dim oOrigAtt As AZDBQuery.AZQAttribute = Nothing
        Dim orgDocNameAtt As AZDBQuery.AZQAttribute = Nothing
        Dim oStore As AZDBQuery.AZQObjectStore = Nothing
        Try
            For Each oOrig In mItems

                ' Resets the match from the previous item, so an unmatched item is not filed as
                ' the earlier item's counterpart.
                If Not oCopy Is Nothing Then oCopy = Nothing
                If bDoc Then
                    ' After Exit For, iCount still holds the matching row, and that row is read
                    ' again when the match is filed.
                    For iCount = marrObjectDoc.GetLowerBound(0) To marrObjectDoc.GetUpperBound(0)
                        Dim _intOid As Integer = Convert.ToInt32(marrObjectDoc.GetValue(iCount, marrObjectDoc.GetLowerBound(1)))
                        oStore = mServer.ObjectStore
                        If oStore.ObjectExists(_intOid) Then
                            oObj = oStore.FindObject(_intOid)
                            If (String.Compare(oObj.Class.Name, oOrig.Class.Name, True) = 0) Then
                                ' Equipment is matched by trimmed ItemNumber and all other classes
                                ' by trimmed DocumentName, both ignoring case, and only after the
                                ' class names are equal.
                                If oObj.IsDerivedFrom("ProcessPlantEquipment") Then
                                    Dim oEquipItem As AZDBQuery.AZQAttribute = oObj.Attribute("ItemNumber")
                                    oOrigAtt = oOrig.Attribute("ItemNumber")
                                    If String.Compare(Trim(oEquipItem.Value()), Trim(oOrigAtt.Value()), True) = 0 Then
                                        oCopy = oObj
                                        Exit For
                                    End If
                                Else
                                    Dim oDocName As AZDBQuery.AZQAttribute = oObj.Attribute("DocumentName")
                                    orgDocNameAtt = oOrig.Attribute("DocumentName")
                                    If String.Compare(Trim(oDocName.Value()), Trim(orgDocNameAtt.Value()), True) = 0 Then
                                        oCopy = oObj
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                If oCopy Is Nothing Then
                    ' With no counterpart, a new copy is made, filed under the original's map
                    ' entry, given the original's references, and then given its attributes.
                    oCopy = oOrig.Class.CreateIDWFObjectForCopy(oOrig)
                    If IsMajorEquipment(oCopy) Then
                        mdfolderindexList = mMap.Item(oOrig.OID)
                        For Each i As Object In mdfolderindexList
                            mLists.Item(i).Attribute("Contents").AppendValue(oCopy, True)
                        Next
                    End If
                    oOrig.IDWFSetReferences(oCopy)
                    oCopy.IDWFCopyAttributes(oOrig)
                Else
                    If IsMajorEquipment(oCopy) Then
                        ' Uses the second column of the matched row as the map key, rather than
                        ' the original's id.
                        Dim _intOid As Integer = Convert.ToInt32(marrObjectDoc.GetValue(iCount, marrObjectDoc.GetLowerBound(1) + 1))
                        mdfolderindexList = mMap.Item(_intOid)
                        For Each folderIndex As Object In mdfolderindexList
                            mLists.Item(folderIndex).Attribute("Contents").AppendValue(oCopy, True)
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception("ReleaseDataVisible GetCopyForFolderRelease Error " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does the reverse of the previous pass: each stored object in the table is compared against
    ''' the released items.
    ''' </summary>
    Private Sub CopyObjectForOnlyDocRelease()
        Dim _objOld As AZDBQuery.AZQObject = Nothing
        Dim _objNew As AZDBQuery.AZQObject = Nothing
        Dim oOrig As AZDBQuery.AZQObject = Nothing
        Dim oOrigAtt As AZDBQuery.AZQAttribute = Nothing
        Dim _attNewDoc As AZDBQuery.AZQAttribute = Nothing
        Dim _oStore As AZDBQuery.AZQObjectStore = Nothing
        Try
            For i As Integer = marrObjectDoc.GetLowerBound(0) To marrObjectDoc.GetUpperBound(0)
                _oStore = mServer.ObjectStore
                If _oStore.ObjectExists(Convert.ToInt32(marrObjectDoc.GetValue(i, marrObjectDoc.GetLowerBound(1)))) Then
                    _objOld = _oStore.FindObject(Convert.ToInt32(marrObjectDoc.GetValue(i, marrObjectDoc.GetLowerBound(1))))
                    ' Resets the match for each row, so only objects with no counterpart among
                    ' mItems are filed below.
                    If Not _objNew Is Nothing Then _objNew = Nothing
                    For Each oOrig In mItems
                        If String.Compare(oOrig.Class.Name, _objOld.Class.Name, True) = 0 Then
                            ' The equipment test here is made on the released item, while the
                            ' previous pass makes it on the stored object.
                            If oOrig.IsDerivedFrom("ProcessPlantEquipment") Then
                                Dim oEquipItem As AZDBQuery.AZQAttribute = oOrig.Attribute("ItemNumber")
                                oOrigAtt = _objOld.Attribute("ItemNumber")
                                If String.Compare(Trim(oEquipItem.Value()), Trim(oOrigAtt.Value()), True) = 0 Then
                                    _objNew = _objOld
                                    Exit For
                                End If
                            Else
                                Dim oDocName As AZDBQuery.AZQAttribute = oOrig.Attribute("DocumentName")
                                _attNewDoc = _objOld.Attribute("DocumentName")
                                If String.Compare(Trim(oDocName.Value()), Trim(_attNewDoc.Value()), True) = 0 Then
                                    _objNew = _objOld
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    If _objNew Is Nothing Then
                        If IsMajorEquipment(_objOld) Then
                            ' The stored object itself is filed, using the row's second-column id
                            ' as the map key.
                            Dim _intOid As Integer = Convert.ToInt32(marrObjectDoc.GetValue(i, marrObjectDoc.GetLowerBound(1) + 1))
                            mdfolderindexList = mMap.Item(_intOid)

                            For Each folderIndex As Object In mdfolderindexList
                                mLists.Item(folderIndex).Attribute("Contents").AppendValue(_objOld, True)
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception("ReleaseDataVisible GetCopyForDocRelease Error " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for objects derived from ProcessPlantEquipment or Document, unless they are
    ''' also derived from one of the excluded classes below.
    ''' </summary>
    Private Function IsMajorEquipment(ByRef oequipment As AZDBQuery.AZQObject) As Boolean
        Dim bres As Boolean = True
        Try
            ' Or evaluates both IsDerivedFrom calls, so each class test runs even when the first
            ' one already holds.
            If Not (oequipment.IsDerivedFrom("ProcessPlantEquipment") Or oequipment.IsDerivedFrom("Document")) Then
                bres = False
            End If
            ' The exclusions win: for example, an object derived from both ProcessPlantEquipment
            ' and Pipe first keeps True, and then is set to False here.
            If oequipment.IsDerivedFrom("Pipe") OrElse oequipment.IsDerivedFrom("ControlEquipment") OrElse oequipment.IsDerivedFrom("Bubbles") _
               OrElse oequipment.IsDerivedFrom("Loop") OrElse oequipment.IsDerivedFrom("MechanicalComponent") Then
                bres = False
            End If
        Catch ex As Exception
            Throw New Exception("ReleaseDataVisible IsMajorEquipment Error " + ex.Message)
        End Try
        Return bres
    End Function

End Class
