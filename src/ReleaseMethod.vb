' Collects the items a release applies to and builds a matching tree of release-result folders
' under the "Released Documents and Data" folder. The constructor keeps the selected object,
' server, session and arguments. IsValidReleaseItem sets the folder flag,
' HasReleaseDocumentRootFolder finds or creates the root folders, and gettingReleaseStuffSuccess
' then fills the shared collections, returning False until the root folder is set. Results are
' read through FolderList (containers in creation order), ReleasableItem (each item once) and
' FolderMap (item OID to 1-based FolderList rows). Private steps rethrow failures as new
' exceptions whose message names the step.
Imports AZDBQuery

Public Class ReleaseMethod
    Implements IDisposable

#Region "VARIABLE"

    ''' <summary>
    ''' Release-documents root folder set by FindFolder; gettingReleaseStuffSuccess returns False
    ''' while it is Nothing, and each top-level release container is appended to its Subfolders.
    ''' </summary>
    Private mRootFolder As AZQObject = Nothing
    Private mObject As AZQObject = Nothing
    Private mServer As AZQGlobals = Nothing
    ''' <summary>
    ''' Index 0 holds the revision text, index 1 the folder label used in container names, index 2 a
    ''' comma-separated list of integer OIDs.
    ''' </summary>
    Private mArgs As Array = Nothing
    Private mAppSession As AZQApplicationSession = Nothing
    Private mFolderList As AZQObjectCollection = Nothing
    ''' <summary>
    ''' Maps an item OID to an ArrayList of 1-based positions in mFolderList;
    ''' gettingReleaseStuffSuccess replaces this instance on each run.
    ''' </summary>
    Private mFolderMap As IDictionary = New Dictionary(Of Integer, ArrayList)

    'release folder list
    Private mReleasableItems As AZQObjectCollection = Nothing
    ''' <summary>
    ''' Set only by IsValidReleaseItem, when the object is neither equipment nor document but has
    ''' contents somewhere in its folder tree; it selects the folder path in
    ''' gettingReleaseStuffSuccess.
    ''' </summary>
    Private mIsFolder As Boolean = False

    ''' <summary>
    ''' Filled by IsMultipleSelect from argument 2.
    ''' </summary>
    Private mOIDs As String() 'multiple select
#End Region

    Public Sub New(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef args As System.Array)
        mObject = self
        mServer = server
        mArgs = args
        mAppSession = mServer.CurrentSession
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' After Dispose, FolderMap returns Nothing; the other collections and objects are
                ' left as they are.
                mFolderMap = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public ReadOnly Property FolderMap() As IDictionary
        Get
            Return mFolderMap
        End Get
    End Property

    Public ReadOnly Property FolderList() As AZQObjectCollection
        Get
            Return mFolderList
        End Get
    End Property

    Public ReadOnly Property ReleasableItem() As AZQObjectCollection
        Get
            Return mReleasableItems
        End Get
    End Property

    ''' <summary>
    ''' Only Folder and Equipment(Maybe Doc) can have release method
    ''' </summary>
    ''' <returns></returns>
    Public Function IsValidReleaseItem() As Boolean
        ' Equipment and documents are accepted by class alone and leave mIsFolder False, so they
        ' take the single or multiple-select path even if they also hold contents.
        If mObject.IsDerivedFrom(ObjectClasses.eqp) OrElse _
           mObject.IsDerivedFrom(ObjectClasses.doc) Then
            Return True
        Else
            ' Any other object is accepted only as a FolderBase whose Contents, or a nested
            ' subfolder's Contents, has a first value.
            If HaveContents(mObject) Then
                mIsFolder = True
                Return True
            End If
        End If

        Return False
    End Function 'isValidReleaseItem

    ''' <summary>
    ''' we need ReleasedDocumentsAndData Folder for further job.
    ''' </summary>
    ''' <returns></returns>
    Public Function HasReleaseDocumentRootFolder() As Boolean
        Dim bSuc As Boolean = False
        ' Besides testing, this call creates either standard folder when it is missing, and an
        ' error there is thrown rather than returned as False.
        FindFolder()
        If mRootFolder IsNot Nothing Then
            bSuc = True
        End If
        Return bSuc
    End Function

    ''' <summary>
    ''' Get releaseStuff
    ''' </summary>
    ''' <returns></returns>
    Public Function gettingReleaseStuffSuccess() As Boolean
        Dim bRet As Boolean = False
        ' Needs HasReleaseDocumentRootFolder to have found or created the root folder first.
        If mRootFolder Is Nothing Then
            Return bRet
        End If

        'This is inner Container
        Dim releaseContainer As AZQObject = Nothing
        Dim folderOrSingleItem As Boolean
        Dim vRowList As New ArrayList
        Dim itemToBeReleased As AZQObject = Nothing
        Dim itemStore As AZQObjectStore = Nothing

        Try
            ' Argument 2 is parsed on both paths, so it must be present even when the selection is
            ' a folder; a missing index makes GetValue throw.
            folderOrSingleItem = Not IsMultipleSelect()
            mReleasableItems = mServer.NewObjectCollection()
            mFolderList = mServer.NewObjectCollection()
            ' Fresh collections on each call mean the properties reflect only the latest run.
            mFolderMap = New Dictionary(Of Integer, ArrayList)

            If Me.mIsFolder Then
                ' The folder path always passes True, so the top container is named after the
                ' folder's display name.
                bRet = BuildReleasableItemsList(mObject, releaseContainer, True)
            Else
                ' With several OIDs the container name comes from the object's Folders attribute
                ' instead of its display name.
                releaseContainer = CreateReleaseContainer(mObject, folderOrSingleItem)
                ' This container is the only FolderList entry on this path, so every item maps to
                ' row 1.
                mFolderList.Append(releaseContainer)
                'root row
                vRowList.Add(1)
                If folderOrSingleItem Then
                    'single select
                    mReleasableItems.Append(mObject)
                    Me.mFolderMap.Add(mObject.OID, vRowList)
                    bRet = True
                Else
                    'multiple select
                    For Each soid As String In mOIDs
                        itemStore = mServer.ObjectStore
                        ' Convert.ToInt32 throws on a non-numeric or blank entry. The loop stops
                        ' at the first OID that does not exist and keeps items already appended:
                        ' for "5,9" with 9 missing the result is True with one item, with 5
                        ' missing it is False with none.
                        If itemStore.ObjectExists(Convert.ToInt32(soid)) Then
                            itemToBeReleased = itemStore.FindObject(Convert.ToInt32(soid))
                            mReleasableItems.Append(itemToBeReleased)
                            ' All selected OIDs share the one vRowList instance holding 1, so
                            ' changing one entry's list changes them all; a repeated OID makes
                            ' Dictionary.Add throw.
                            Me.mFolderMap.Add(itemToBeReleased.OID, vRowList)
                            bRet = True
                        Else
                            Return bRet
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Only the message of the caught exception is copied; it is not kept as
            ' InnerException.
            Throw New Exception("ReleaseMethod getReleaseStuff Error " & ex.Message)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Get multiple arguments
    ''' </summary>
    ''' <returns></returns>
    Private Function IsMultipleSelect() As Boolean
        Dim bFlag As Boolean = False
        Try
            ' Example: "101,102" splits into two entries and counts as multiple select; "101" or
            ' an empty string yields one entry and counts as single.
            Dim soids As String = CStr(mArgs.GetValue(2))
            mOIDs = soids.Split(","c)
            If mOIDs.Length > 1 Then
                bFlag = True
            End If
        Catch ex As Exception
            Throw New Exception("ReleaseMethod IsMultipleSelect Error " & ex.Message)
        End Try
        Return bFlag
    End Function

    ''' <summary>
    ''' Find Folder - Information by Status and ReleasedDocumentsAndData
    ''' </summary>
    Private Sub FindFolder()
        Dim informationFolder As AZQObject = Nothing
        Dim classMembers As AZQObjectCollection = Nothing
        Dim objectStore As AZQObjectStore = Nothing
        Try

            ' Both lookups search only members of the Folder class by their FolderName value.
            classMembers = mServer.ClassStore.FindClass(ObjectClasses.folder).Members
            'get   information folder
            informationFolder = classMembers.FindMatchingObject(FolderAttrs.name, FolderNames.InformationStatus)

            'not find .create it.
            If informationFolder Is Nothing Then
                ' With an empty discipline CreateFolder sets CheckForDiscipline to False instead
                ' of an owning discipline.
                Using cf As CreateFolder = New CreateFolder
                    objectStore = mServer.ObjectStore
                    informationFolder = cf.Create(objectStore, ObjectClasses.folder, FolderNames.InformationStatus, "")
                End Using
            End If

            'get release document folder
            mRootFolder = classMembers.FindMatchingObject(FolderAttrs.name, FolderNames.ReleaseDoc)
            ' The release folder is linked under Information by Status only when it is created
            ' here; an existing one is used wherever it already sits.
            If mRootFolder Is Nothing Then
                Using cf As CreateFolder = New CreateFolder
                    objectStore = mServer.ObjectStore
                    mRootFolder = cf.Create(objectStore, ObjectClasses.folder, FolderNames.ReleaseDoc, "")
                End Using

                'this folder is not existed, so add it under of information folder.
                informationFolder.Attribute(FolderAttrs.subfolder, Type.Missing).AppendValue(mRootFolder, Type.Missing, Type.Missing)
            End If
        Catch ex As Exception
            Throw New Exception("ReleaseMethod FindFolder Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Create release container-url release result.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="bsingle">single or multiple EqpSystem</param>
    ''' <returns></returns>
    Private Function CreateReleaseContainer(ByRef source As AZQObject, ByVal bsingle As Boolean) As AZQObject
        Dim reFolder As AZQObject = Nothing
        Dim folderName As String
        Dim currentDate As String
        Dim eqpSysName As String
        Dim rev As String
        Dim endIndex As Integer
        Dim attrFolders As AZQAttribute = Nothing
        Dim refSource As AZQObject = Nothing
        Dim objectStore As AZQObjectStore = Nothing
        Try
            eqpSysName = String.Empty
            ' Arguments 0 and 1 are read first, so a missing entry fails here and an empty one
            ' fails at the capitalisation below.
            rev = CStr(mArgs.GetValue(0))
            folderName = CStr(mArgs.GetValue(1))
            If bsingle Then
                eqpSysName = source.DisplayName()
            Else
                ' if folder, release doc id's from all back revisions
                'get about object
                attrFolders = source.Attribute("Folders", Type.Missing)

                ' The loop runs only when slot 1 holds a value; every filled slot whose EBSOrSBS
                ' is False overwrites the name, so the last such folder wins and the name stays
                ' empty if none qualifies.
                If attrFolders.HasValue(1) Then

                    For cntCounter As Integer = 1 To attrFolders.Count
                        'only for Information by Status
                        If attrFolders.HasValue(cntCounter) Then
                            refSource = CType(attrFolders.Value(cntCounter, Type.Missing), AZQObject)
                            If refSource.Attribute(FolderAttrs.ebs, Type.Missing).Value(Type.Missing, Type.Missing) = False Then
                                eqpSysName = CStr(refSource.Attribute(FolderAttrs.name, Type.Missing).Value(Type.Missing, Type.Missing))
                            End If
                        End If
                    Next

                Else
                    eqpSysName = source.DisplayName()
                End If
            End If

            'handle the special char i.e.
            endIndex = Trim(rev).ToLower().IndexOf("release", 1)
            ' Cuts the trimmed text from the character before "release". The search starts at index
            ' 1, so a leading "release" is kept. Example: "Construction Release" gives index 13 and
            ' keeps "Construction".
            If endIndex <> -1 Then
                rev = Trim(rev).Substring(0, endIndex - 1)
            End If

            ' Without a "release" match the untrimmed text is kept, and an empty value makes
            ' Substring(0, 1) throw. Example: "CONSTRUCTION" becomes "Construction", and label
            ' "for HOLD" becomes "For hold".
            rev = rev.Substring(0, 1).ToUpper() & rev.Substring(1, rev.Length - 1).ToLower()
            folderName = folderName.Substring(0, 1).ToUpper() & folderName.Substring(1, folderName.Length - 1).ToLower()

            currentDate = Format(DateTime.Today, "yyyy-MM-dd")

            ' Example: revision "Construction Release", label "HOLD" and system "Pump A" give
            ' "<today as yyyy-MM-dd>- Construction Release For Hold: Pump A".
            Dim containerName As String = currentDate & "- " & rev & " Release For " & folderName & ": " & eqpSysName

            Using cf As CreateFolder = New CreateFolder
                objectStore = mServer.ObjectStore
                ' The container is a RetrievableFolder owned by the session discipline;
                ' CreateFolder traces and rethrows when that discipline is Nothing.
                reFolder = cf.Create(objectStore, ObjectClasses.retrievablefolder, containerName, mAppSession.Discipline)
            End Using
            ' Each call adds a new container under the root folder; nothing checks for an existing
            ' one with the same name.
            mRootFolder.Attribute(FolderAttrs.subfolder, Type.Missing).Append(reFolder)

        Catch ex As Exception
            Throw New Exception("ReleaseMethod CreateReleaseContainer Error" & ex.Message)
        End Try
        Return reFolder
    End Function


    Private Function HaveContents(ByRef folder As AZQObject) As Boolean
        Dim bHas As Boolean = False
        Dim attrFolders As AZQAttribute = Nothing
        Dim refFolder As AZQObject = Nothing
        Try
            ' Objects not derived from FolderBase count as empty, which also ends the recursion at
            ' non-folder entries.
            If folder.IsDerivedFrom(ObjectClasses.base) Then
                ' A filled first Contents slot answers at once; otherwise the subfolders are
                ' searched.
                If folder.Attribute(FolderAttrs.contents, Type.Missing).HasValue(1) Then
                    Return True
                End If

                attrFolders = folder.Attribute(FolderAttrs.subfolder, Type.Missing)
                ' Subfolders are scanned only when slot 1 holds a value, and the loop keeps going
                ' after a match.
                If attrFolders.HasValue(1) Then
                    For cntCounter As Integer = 1 To attrFolders.Count
                        If attrFolders.HasValue(cntCounter) Then
                            refFolder = CType(attrFolders.Value(cntCounter, Type.Missing), AZQObject)
                            If HaveContents(refFolder) Then
                                bHas = True
                            End If
                        End If
                    Next
                End If
            Else
                bHas = False
            End If

        Catch ex As Exception
            Throw New Exception("ReleaseMethod HaveContents Error " & ex.Message)
        End Try
        Return bHas
    End Function


    ''' <summary>
    ''' Build release list, if there is sub-folder, we will also traverse it.
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <returns></returns>
    Private Function BuildReleasableItemsList(ByRef folder As AZQObject, ByRef releaseContainer As AZQObject, ByRef bfolderOrSingleItem As Boolean) As Boolean
        Dim attrContents As AZQAttribute = Nothing
        Dim attrSubfolder As AZQAttribute = Nothing
        Dim containerForChildren As AZQObject = Nothing
        Dim releaseContainerName As String
        Dim subfolder As AZQObject = Nothing
        BuildReleasableItemsList = False
        Dim itemStore As AZQObjectStore = Nothing
        Try
            ' Only the top call has no parent container and creates the dated container under the
            ' root folder; deeper calls create a plain Folder named after the source subfolder and
            ' append it to the parent container's Subfolders, so the result tree mirrors the
            ' source tree.
            If releaseContainer Is Nothing Then
                containerForChildren = CreateReleaseContainer(folder, bfolderOrSingleItem)

            Else

                releaseContainerName = CStr(folder.Attribute(FolderAttrs.name, Type.Missing).Value(1, Type.Missing))

                Using cf As CreateFolder = New CreateFolder
                    itemStore = mServer.ObjectStore
                    containerForChildren = cf.Create(itemStore, ObjectClasses.folder, releaseContainerName, mAppSession.Discipline)
                End Using

                attrSubfolder = releaseContainer.Attribute(FolderAttrs.subfolder, Type.Missing)
                attrSubfolder.Append(containerForChildren)
            End If

            'name "Folder", collection"Subfolders" Actually this is release result folder.
            mFolderList.Append(containerForChildren)

            'Determine all the visible items in this folder
            attrContents = folder.Attribute(FolderAttrs.contents, Type.Missing)

            ' The container was appended to mFolderList before this contents pass, so
            ' mFolderList.Count is its 1-based row when DealWithFolderContents records items.
            If attrContents.HasValue(1) Then
                DealWithFolderContents(attrContents)
            End If

            'Go into the unvisited sub-folders of this unvisited folder
            attrSubfolder = folder.Attribute(FolderAttrs.subfolder, Type.Missing)

            If attrSubfolder.HasValue(1) Then
                For cntCounter As Integer = 1 To attrSubfolder.Count
                    If attrSubfolder.HasValue(cntCounter) Then
                        subfolder = CType(attrSubfolder.Value(cntCounter, Type.Missing), AZQObject)
                        If subfolder IsNot Nothing Then
                            ' Subfolders derived from PbsV2Container are skipped entirely: no
                            ' container is made and none of their contents are collected.
                            If Not subfolder.IsDerivedFrom(ObjectClasses.pbs) Then
                                'sub-folder does not have release attribute
                                BuildReleasableItemsList(subfolder, containerForChildren, bfolderOrSingleItem)
                            End If
                        End If
                    End If
                Next
            End If
            ' The result is True whenever the method returns; errors leave as exceptions, and the
            ' recursive calls' results are not used.
            BuildReleasableItemsList = True
        Catch ex As Exception
            ' Errors from nested calls are wrapped again at each level, so the message repeats
            ' this prefix once per depth.
            Throw New Exception("ReleaseMethod  BuildReleasableItemsList Error " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Handle folder contents
    ''' </summary>
    ''' <param name="attrContents"></param>
    ''' <returns></returns>
    Private Function DealWithFolderContents(ByRef attrContents As AZQAttribute) As Boolean
        Dim success As Boolean = True

        Dim refObject As AZQObject = Nothing
        Dim owningDiscipline As AZQAttribute = Nothing

        Try
            For cntCounter As Integer = 1 To attrContents.Count
                If attrContents.HasValue(cntCounter) Then
                    refObject = CType(attrContents.Value(cntCounter, Type.Missing), AZQObject)
                    ' The next test keeps an item only when the session discipline is set and
                    ' equals the item's OwningDiscipline, and the item derives from Datasheet or
                    ' equipment or has the exact class name PPID or PFD, so subclasses of those
                    ' two do not match.
                    owningDiscipline = refObject.Attribute(FolderAttrs.discipline, Type.Missing)

                    'Determine if the object is the proper type and version
                    If Not IsNothing(mAppSession.Discipline) AndAlso Not DBNull.Value.Equals(owningDiscipline.Value(Type.Missing, Type.Missing)) AndAlso owningDiscipline.Value(Type.Missing, Type.Missing) = mAppSession.Discipline Then
                        If refObject.IsDerivedFrom(ObjectClasses.datasheet) OrElse refObject.IsDerivedFrom(ObjectClasses.eqp) OrElse refObject.Class.Name = ObjectClasses.ppid OrElse refObject.Class.Name = ObjectClasses.pfd Then
                            ' An item in several folders is appended to mReleasableItems once,
                            ' while its map entry gathers each row.
                            If mFolderMap.Contains(refObject.OID) Then
                                ' Example: an item found in containers at rows 2 and 4 ends with
                                ' the list [2, 4]; listed twice in one folder, row 2 would appear
                                ' twice.
                                Dim vRowList As ArrayList = DirectCast(mFolderMap(refObject.OID), ArrayList)
                                vRowList.Add(mFolderList.Count)
                                mFolderMap(refObject.OID) = vRowList
                            Else
                                'add rel list
                                mReleasableItems.Append(refObject)
                                Dim vRowList As New ArrayList
                                vRowList.Add(mFolderList.Count)
                                mFolderMap.Add(refObject.OID, vRowList)
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception("ReleaseMethod DealWithFolderContents Error " & ex.Message)
        End Try

        ' Always True; failures leave as exceptions.
        Return success
    End Function

    ''' <summary>
    ''' Release
    ''' </summary>
    ''' <param name="obj"></param>
    Private Sub Release(ByRef obj As AZQObject)
        ' Only reads the OID: a Nothing object is ignored and a failing read is traced, not
        ' thrown.
        If obj IsNot Nothing Then
            Try
                Dim id As Long = obj.OID
            Catch ex As Exception
                Trace.WriteLine(ex.Message)
            End Try
        End If
    End Sub

End Class
