' Copies released items back into the current session when the user retrieves a released folder
' owned by another discipline. RetrieveData checks the folder's discipline and class, then
' RetrieveImplementation picks one of two sources. In auto mode the folder tree is walked for
' equipment and documents; in correlated mode the caller's arguments name source OIDs and the
' existing objects they update. CopyOrUpdateObject then creates or updates non-documents first and
' documents second, recording each document copy against its source. Finally, when at least two
' PFD or PPID documents were produced, shared associations are set on each of them.
Imports AZDBQuery

Friend Class RetrieveAllData
    Implements IDisposable

#Region "Class Variables"
    Private mObject As AZQObject = Nothing
    Private mServer As AZQGlobals = Nothing
    Private mObjStore As AZQObjectStore = Nothing
    ''' <summary>
    ''' Receives the retrieved folder first, then every created or updated object in the order
    ''' handled; passed to each document's association calls.
    ''' </summary>
    Private mAssociationObjects As AZQObjectCollection = Nothing
    ''' <summary>
    ''' Items to retrieve, filled by GetAutoRetrieveSource or GetCorrelativeRetrieveSource before
    ''' CopyOrUpdateObject reads it.
    ''' </summary>
    Private mReleasedItemColl As AZQObjectCollection = Nothing
    Private mNewDocs As AZQObjectCollection = Nothing
    Private mSession As AZQApplicationSession = Nothing
    ''' <summary>
    ''' The caller's arguments; how many there are decides between auto and correlated retrieval.
    ''' </summary>
    Private mArgs As Object() = Nothing
    ''' <summary>
    ''' Maps the OID of each document copy to the released document it came from; read when shared
    ''' associations are set.
    ''' </summary>
    Private mNewDocMap As New Hashtable
    ''' <summary>
    ''' Correlated mode only: maps a source OID to its existing target object, or to Nothing when
    ''' the caller gave a target of 0.
    ''' </summary>
    Private mCorrelatedItems As New Hashtable
#End Region

#Region "Constructor"
    Public Sub New(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef arguments As System.Array)
        mObject = self
        mServer = server
        mArgs = CType(arguments, Object())
        mObjStore = mServer.ObjectStore
        mSession = mServer.CurrentSession
    End Sub
#End Region

#Region "Implement IDisposable Interface"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

#Region "Methods"
    Public Sub RetrieveData()
        Dim sessionDiscipline As String
        sessionDiscipline = mSession.Discipline.Trim()
        Dim owningDiscipline As AZQAttribute = Nothing
        Try
            owningDiscipline = mObject.Attribute("OwningDiscipline")
            ' When OwningDiscipline has no value, nothing is retrieved and no message is sent.
            If owningDiscipline.HasValue() Then
                ' Both values are trimmed and compared case-insensitively, so an owner of "Piping
                ' " matches a session discipline of "piping" and the retrieve is refused.
                If Not String.Compare(owningDiscipline.Value().ToString().Trim(), sessionDiscipline, True) = 0 Then
                    If mObject.IsDerivedFrom("RetrievableFolder") Then
                        RetrieveImplementation()
                    Else
                        mServer.SendErrorMessage("Only released folders not owned by your discipline can be retrieved")
                        Exit Sub
                    End If
                Else
                    mServer.SendErrorMessage("Only released folders not owned by your discipline can be retrieved")
                    Exit Sub
                End If
            End If
        Catch e As Exception
            ' Failures are reported to the user here rather than rethrown, so the caller does not
            ' receive the exception.
            mServer.SendErrorMessage("IDWFService Retrieve Error " + e.Message)
        End Try

    End Sub

    Private Sub RetrieveImplementation()
        mAssociationObjects = mServer.NewObjectCollection()
        mReleasedItemColl = mServer.NewObjectCollection()
        mNewDocs = mServer.NewObjectCollection()

        Dim bIsAuto As Boolean = True

        Try
            ' Example: Nothing, an empty array or one argument keeps auto mode; {"101,102",
            ' "201,0"} has bounds 0 and 1 and switches to correlated mode.
            If mArgs IsNot Nothing Then 'auto copy back
                If mArgs.GetUpperBound(0) > mArgs.GetLowerBound(0) Then
                    'retrieve with correspondence-specific parms
                    bIsAuto = False
                End If
            End If

            mAssociationObjects.Append(mObject)
            If bIsAuto Then
                GetAutoRetrieveSource(mObject)
            Else
                ' A failed correlation check has already sent its own message, so nothing is
                ' copied.
                If Not GetCorrelativeRetrieveSource() Then Exit Sub
            End If

            CopyOrUpdateObject(bIsAuto)
            Dim pObj As AZQObject = Nothing
            Dim pSource As AZQObject = Nothing

            'IDWF7.1 traverse pfd and ppid docs to set shared associations
            Dim i As Integer = 0
            For Each pObj In mNewDocs
                If pObj.IsDerivedFrom("PFD") OrElse pObj.IsDerivedFrom("PPID") Then
                    i = i + 1
                End If
            Next

            ' Counts the PFD and PPID copies; shared associations are set only when there are two
            ' or more.
            If i > 1 Then
                For Each pObj In mNewDocs
                    If pObj.IsDerivedFrom("PFD") OrElse pObj.IsDerivedFrom("PPID") Then
                        pSource = CType(mNewDocMap.Item(pObj.OID), AZQObject)
                        pObj.IDWFSetSharedAssociations(pSource, mAssociationObjects)
                    End If
                Next
            End If

            If bIsAuto Then
                mServer.SendStatusMessage("auto retrieve completed successfully")
            Else
                mServer.SendStatusMessage("retrieve completed successfully")
            End If

        Catch e As System.Runtime.InteropServices.COMException
            ' Only COM exceptions are wrapped here; the plain exceptions thrown by the helper
            ' methods pass through to RetrieveData unchanged.
            Throw New Exception("RetrieveAllData RetrieveImplementation Error " + e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the folder and all its subfolders depth-first, appending every equipment object and
    ''' document found in Contents to mReleasedItemColl.
    ''' </summary>
    Private Sub GetAutoRetrieveSource(ByRef pfolder As AZQObject)
        Dim Contents As AZQAttribute = Nothing
        Dim SubFolders As AZQAttribute = Nothing
        Dim pObj As AZQObject = Nothing
        Dim pSubFolder As AZQObject = Nothing

        Try
            ' Attribute slots are indexed from 1 and can be empty, so each slot is checked before
            ' it is read.
            Contents = pfolder.Attribute("Contents")

            If Contents.HasValue() Then
                For i As Integer = 1 To Contents.Count
                    If Contents.HasValue(i) Then
                        pObj = CType(Contents.Value(i), AZQObject)
                        If Not pObj Is Nothing Then
                            If pObj.IsDerivedFrom("ProcessPlantEquipment") _
                                OrElse pObj.IsDerivedFrom("Document") Then
                                mReleasedItemColl.Append(pObj)
                            End If
                        End If
                    End If
                Next
            End If

            SubFolders = pfolder.Attribute("Subfolders")

            If SubFolders.HasValue Then
                For i As Integer = 1 To SubFolders.Count
                    If SubFolders.HasValue(i) Then
                        pSubFolder = CType(SubFolders.Value(i), AZQObject)
                        If (Not pSubFolder Is Nothing) Then
                            GetAutoRetrieveSource(pSubFolder)
                        End If
                    End If
                Next
            End If
        Catch e As Exception
            Throw New Exception("RetrieveAllData GetAutoRetrieveSource Error " + e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first argument as comma-separated source OIDs and the last as target OIDs, pairing
    ''' them by position. It sends an error message and returns False when the lists differ in
    ''' length or any OID cannot be found. Items gathered before that point stay gathered, but
    ''' RetrieveImplementation then stops without copying.
    ''' </summary>
    Private Function GetCorrelativeRetrieveSource() As Boolean
        Dim bSuccess As Boolean = True

        Try
            Dim sources As String() = mArgs.GetValue(mArgs.GetLowerBound(0)).ToString().Split(","c)
            Dim targets As String() = mArgs.GetValue(mArgs.GetUpperBound(0)).ToString().Split(","c)

            ' Example: sources "101,102" and targets "201" have upper bounds 1 and 0, so the
            ' request is refused.
            If (sources.GetLowerBound(0) <> targets.GetLowerBound(0)) OrElse _
                (sources.GetUpperBound(0) <> targets.GetUpperBound(0)) Then
                mServer.SendErrorMessage("A one-to-one correspondence must exist between retrievable items and their correlated objects")
                bSuccess = False
                Exit Try
            End If

            Dim src As AZQObject = Nothing
            Dim tgt As AZQObject = Nothing
            Dim message As String

            For i As Integer = sources.GetLowerBound(0) To sources.GetUpperBound(0)
                Dim s As String
                s = sources.GetValue(i)


                ' Text that is not a number makes Convert.ToInt32 throw; that ends in the wrapped
                ' exception below rather than in an error message.
                If mObjStore.ObjectExists(Convert.ToInt32(s)) Then
                    src = mObjStore.FindObject(Convert.ToInt32(s))
                    ' The sign of a target OID is dropped, so "-201" and "201" name the same
                    ' object; 0 means the source has no existing counterpart and a new object will
                    ' be created.
                    Dim targetOID = Math.Abs(Convert.ToInt32(targets.GetValue(i)))
                    If targetOID = 0 Then
                        ' tgt keeps its value from the previous pair, so it must be cleared here
                        ' or the earlier target would be paired again.
                        If Not tgt Is Nothing Then
                            tgt = Nothing
                        End If
                    Else
                        If mObjStore.ObjectExists(targetOID) Then
                            tgt = mObjStore.FindObject(targetOID)
                        Else
                            message = "Unable to locate correlated object " + targetOID.ToString()
                            mServer.SendErrorMessage(message)
                            bSuccess = False
                            Exit Try
                        End If
                    End If


                    If Not mReleasedItemColl.IsMember(src) Then
                        mReleasedItemColl.Append(src)
                    End If
                    ' If a source OID appears twice, only its first target is kept.
                    If Not mCorrelatedItems.ContainsKey(src.OID) Then
                        mCorrelatedItems.Add(src.OID, tgt)
                    End If
                Else
                    message = "Unable to locate retrievable item " + s
                    mServer.SendErrorMessage(message)
                    bSuccess = False
                    Exit Try
                End If

            Next

        Catch e As Exception
            Throw New Exception("RetrieveAllData GetCorrelativeRetrieveSource Error " + e.Message)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Decides, for each released item, which object receives its data. If no object is found, a
    ''' new one is created. If a folder is found, a new object is created and added to its Contents.
    ''' Any other object found is updated in place, with references set in both directions.
    ''' </summary>
    Private Sub CopyOrUpdateObject(ByVal bIsAuto As Boolean)
        Try
            Dim i As Integer
            Dim bInThisPass As Boolean
            Dim bIsDocument As Boolean
            Dim pObj As AZQObject = Nothing
            Dim pExistingObj As AZQObject = Nothing
            Dim pCopyObj As AZQObject = Nothing

            ' Non-documents are handled in pass 1 so their copies are already in
            ' mAssociationObjects when documents set internal associations in pass 2.
            For i = 1 To 2
                For Each pObj In mReleasedItemColl    'pObj could be an external document or an internal object

                    bInThisPass = False
                    bIsDocument = pObj.IsDerivedFrom("Document")
                    If i = 1 Then
                        bInThisPass = Not bIsDocument
                    ElseIf i = 2 Then
                        bInThisPass = bIsDocument
                    End If


                    If bInThisPass Then
                        If bIsAuto Then
                            ' Auto mode asks the released item for its existing counterpart;
                            ' correlated mode looks up the target the caller gave, which can be
                            ' Nothing.
                            pExistingObj = pObj.IDWFRetrieveObjectOrContainer
                        Else
                            pExistingObj = CType(mCorrelatedItems.Item(pObj.OID), AZQObject)
                        End If

                        If pExistingObj Is Nothing Then
                            'reset associations, create new objects, and copy attributes
                            pCopyObj = CreateNewRetrievedObj(pObj)
                        Else
                            If pExistingObj.IsDerivedFrom("FolderBase") Then
                                pCopyObj = CreateNewRetrievedObj(pObj)
                                pExistingObj.Attribute("Contents").Append(pCopyObj)
                            Else
                                pCopyObj = pExistingObj
                                pCopyObj.IDWFSetReferences(pObj)
                                pObj.IDWFSetReferences(pExistingObj)
                            End If
                        End If

                        'IDWF6.4
                        If Not pCopyObj.IsDerivedFrom("Diagram") Then
                            pCopyObj.IDWFCopyAttributes(pObj)
                        End If


                        mAssociationObjects.Append(pCopyObj)
                        If i = 2 Then
                            pCopyObj.IDWFSetInternalAssociations(pObj, mAssociationObjects, True)
                            mNewDocs.Append(pCopyObj)
                            mNewDocMap.Add(pCopyObj.OID, pObj)
                        End If
                    End If
                Next
            Next

        Catch e As Exception
            Throw New Exception("RetrieveAllData CreateOrUpdateObject Error " + e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates an empty object of the source's class, by class name, in the object store, and sets
    ''' references from each object to the other; copying attributes is left to the caller.
    ''' </summary>
    Private Function CreateNewRetrievedObj(ByRef source As AZQObject) As AZQObject
        Dim targetObj As AZQObject = Nothing
        Dim classObj As AZQClass = Nothing
        Try
            classObj = source.Class
            targetObj = mObjStore.CreateObject(classObj.Name)
            targetObj.IDWFSetReferences(source)
            source.IDWFSetReferences(targetObj)
        Catch e As Exception
            Throw New Exception("RetrieveAllData CreateNewRetrievedObj Error " + e.Message)
        End Try

        Return targetObj
    End Function

    Private Sub Release(ByRef obj As AZQObject)
        If obj Is Nothing Then Exit Sub
        Dim oid As Long
        Try
            oid = obj.OID
        Catch e As Exception
            Trace.WriteLine("RetrieveAll Release Exception: " + e.StackTrace)
        End Try
    End Sub
#End Region

End Class
