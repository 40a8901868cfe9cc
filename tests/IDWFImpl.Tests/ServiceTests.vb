Imports AZDBQuery
Imports Xunit

''' <summary>Each test calls IDWFService as the server does, then reads the store and the messages sent.</summary>
Public Class ServiceTests

    ''' <summary>
    ''' A folder release files copies, not the originals, in one dated container, and repeats Area A
    ''' and its item as a copied subfolder.
    ''' </summary>
    <Fact>
    Public Sub ReleaseDataVisibleFilesCopiesOfAFolderTreeInADatedContainer()
        Dim store As New Store
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", unit)
        store.Add("ProcessPlantEquipment", "V-201", store.Add("Folder", "Area A", unit))

        ' The first release creates Released Documents and Data with exactly one container under
        ' it.
        Dim container As AZQObject = Assert.Single(store.Release("visible", unit))

        ' The name is built as date, "- ", revision, " For ", capitalised discipline, ": ", then
        ' the released folder's name.
        Assert.Equal(Store.Today & "- Construction Release For Piping: Unit 100", container.DisplayName())
        ' The container is a RetrievableFolder, the class the retrieve tests release from.
        Assert.True(container.IsDerivedFrom("RetrievableFolder"))
        Assert.Equal({"P-101"}, Store.Names(container))
        Assert.NotSame(p101, Store.Values(container, "Contents")(0))
        Assert.Equal({"Area A"}, Store.Names(container, "Subfolders"))
        Assert.Equal({"V-201"}, Store.Names(Store.Values(container, "Subfolders")(0)))
    End Sub

    ''' <summary>
    ''' The copy keeps the source's plain attributes. With no session discipline the release throws,
    ''' and the check at the end shows it filed no second container.
    ''' </summary>
    <Fact>
    Public Sub ReleaseObjectOnlyFilesACopyOfTheSelectedItem()
        Dim store As New Store
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101")

        Dim container As AZQObject = Assert.Single(store.Release("objects", p101))

        Dim copy As AZQObject = Assert.Single(Store.Values(container, "Contents"))
        Assert.NotSame(p101, copy)
        Assert.Equal("P-101", copy.DisplayName())
        Assert.Equal(Of Object)("Process", copy.Attribute("OwningDiscipline").Value())

        store.Server.CurrentSession.Discipline = Nothing
        Assert.Throws(Of Exception)(Sub() store.Release("objects", p101))
        Assert.Single(Store.Values(store.Folder("Released Documents and Data"), "Subfolders"))
    End Sub

    ''' <summary>
    ''' The unit's Contents order, P-101 then PID-100, carries into the container. So released(0) is
    ''' P-101's copy and released(1) is PID-100's copy.
    ''' </summary>
    <Fact>
    Public Sub AutoRetrieveCopiesAReleasedFolderIntoAnotherDiscipline()
        Dim store As New Store
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", unit)
        store.Add("PPID", "PID-100", unit).Attribute("Items").Append(p101)
        Dim container As AZQObject = store.Release("visible", unit)(0)
        Dim released As List(Of AZQObject) = Store.Values(container, "Contents")

        store.Server.CurrentSession.Discipline = "Mechanical"
        store.Service.RetrieveAllData(container, store.Server, Nothing)

        Assert.Equal("status: auto retrieve completed successfully", store.Server.Messages.Last())
        ' After the retrieve three P-101 objects exist: the original, its released copy and the
        ' retrieved copy. Last() is the retrieved copy because it has the highest OID.
        Dim retrievedP101 As AZQObject = store.Named("ProcessPlantEquipment", "P-101").Last()
        Assert.Same(released(0), retrievedP101.IDWFRetrieveObjectOrContainer())
        Dim retrievedPid As AZQObject = store.Server.ClassStore.FindClass("PPID").Members.Last()
        Assert.Same(released(1), retrievedPid.IDWFRetrieveObjectOrContainer())
        ' The retrieved document shows the retrieved P-101, not the released one it was copied
        ' from.
        Assert.Equal({retrievedP101}, Store.Values(retrievedPid, "Items"))
    End Sub

    ''' <summary>
    ''' Sources and targets pair by position. For example, p101 pairs with target, which is updated
    ''' in place, and v201 pairs with 0, which makes a new copy.
    ''' </summary>
    <Fact>
    Public Sub CorrelatedRetrieveUpdatesEachTargetAndCopiesWhereTheTargetIsZero()
        Dim store As New Store
        Dim released As AZQObject = store.Add("RetrievableFolder", "Released")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", released)
        Dim v201 As AZQObject = store.Add("ProcessPlantEquipment", "V-201", released)
        store.Server.CurrentSession.Discipline = "Mechanical"
        ' The target belongs to the retrieving discipline.
        Dim target As AZQObject = store.Add("ProcessPlantEquipment", "P-101 old", owner:="Mechanical")

        store.Service.RetrieveAllData(released, store.Server, New Object() {p101.OID & "," & v201.OID, target.OID & ",0"})

        Assert.Equal("status: retrieve completed successfully", store.Server.Messages.Last())
        ' The update overwrites the target's name and owner with the source's values.
        Assert.Equal("P-101", target.DisplayName())
        Assert.Equal(Of Object)("Process", target.Attribute("OwningDiscipline").Value())
        Assert.Same(p101, target.IDWFRetrieveObjectOrContainer())
        Assert.Same(v201, store.Named("ProcessPlantEquipment", "V-201").Last().IDWFRetrieveObjectOrContainer())
    End Sub

    ''' <summary>
    ''' The revision is trimmed and title-cased, so "construction RELEASE" and "  construction
    ''' RELEASE" both give "Construction Release".
    ''' </summary>
    <Fact>
    Public Sub ContainerIsNamedFromDateRevisionFolderNameAndDisplayName()
        Dim store As New Store
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101")

        For Each revision As String In {"construction RELEASE", "  construction RELEASE"}
            Dim container As AZQObject = store.Release("objects", p101, revision).Last()

            Assert.Equal(Store.Today & "- Construction Release For Piping: P-101", container.DisplayName())
        Next
    End Sub

    ''' <summary>
    ''' P-101 sits in System 7, which is EBS, and in Unit 100. The container takes Unit 100's name,
    ''' and V-201, in no folder, still joins the same container.
    ''' </summary>
    <Fact>
    Public Sub MultipleSelectionFilesEveryItemInOneContainerNamedAfterItsNonEbsFolder()
        Dim store As New Store
        Dim system As AZQObject = store.Add("Folder", "System 7")
        system.Attribute("EBSOrSBS").Value() = True
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", system)
        unit.Attribute("Contents").Append(p101)
        Dim v201 As AZQObject = store.Add("ProcessPlantEquipment", "V-201")

        ' The oids argument lists the selection; with it, the single call files both items
        ' together.
        Dim container As AZQObject = Assert.Single(store.Release("visible", p101, oids:=p101.OID & "," & v201.OID))

        Assert.Equal(Store.Today & "- Construction Release For Piping: Unit 100", container.DisplayName())
        Assert.Equal({"P-101", "V-201"}, Store.Names(container))
    End Sub

    ''' <summary>
    ''' A second release reuses both standard folders instead of making new ones.
    ''' </summary>
    <Fact>
    Public Sub StandardFoldersAreMadeOnceAndReused()
        Dim store As New Store
        store.Release("objects", store.Add("ProcessPlantEquipment", "P-101"))
        Dim releases As List(Of AZQObject) = store.Release("objects", store.Add("ProcessPlantEquipment", "V-201"))

        Assert.Equal(2, releases.Count)
        Dim status As AZQObject = Assert.Single(store.Named("Folder", "Information by Status"))
        Dim root As AZQObject = Assert.Single(store.Named("Folder", "Released Documents and Data"))
        ' Released Documents and Data is the only subfolder of Information by Status.
        Assert.Equal({root}, Store.Values(status, "Subfolders"))
        Assert.Equal(Of Object)(False, root.Attribute("CheckForDiscipline").Value())
    End Sub

    ''' <summary>
    ''' A visible release leaves out a PbsV2Container subtree, an item owned by Mechanical and a
    ''' plain Diagram. Only the Datasheet is filed.
    ''' </summary>
    <Fact>
    Public Sub FolderTreeLeavesOutPbsSubtreesOtherDisciplinesAndOtherClasses()
        Dim store As New Store
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        store.Add("ProcessPlantEquipment", "P-900", store.Add("PbsV2Container", "PBS", unit))
        store.Add("ProcessPlantEquipment", "E-1", unit, owner:="Mechanical")
        store.Add("Diagram", "Sketch", unit)
        store.Add("Datasheet", "DS-1", unit)

        Dim container As AZQObject = store.Release("visible", unit)(0)

        Assert.Equal({"DS-1"}, Store.Names(container))
        ' The PBS folder is not repeated as a subfolder.
        Assert.Empty(Store.Values(container, "Subfolders"))
    End Sub

    ''' <summary>
    ''' The document shows P-101, which is released too, and E-5, which is in no folder and owned by
    ''' Mechanical.
    ''' </summary>
    <Fact>
    Public Sub DocumentFilesTheCopiesOfWhatItShowsWithoutCopyingAReleasedItemAgain()
        Dim store As New Store
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", unit)
        Dim pid As AZQObject = store.Add("PPID", "PID-100", unit)
        pid.Attribute("Items").Append(p101)
        pid.Attribute("Items").Append(store.Add("ProcessPlantEquipment", "E-5", owner:="Mechanical"))

        Dim container As AZQObject = store.Release("visible", unit)(0)

        ' E-5 is filed after the document, although the release left out E-1 when it was a
        ' Mechanical item directly in the folder.
        Assert.Equal({"P-101", "PID-100", "E-5"}, Store.Names(container))
        ' Two P-101s means the original plus one copy: showing it in the document does not copy it
        ' a second time.
        Assert.Equal(2, store.Named("ProcessPlantEquipment", "P-101").Count)
        Dim filed As List(Of AZQObject) = Store.Values(container, "Contents")
        ' The document copy shows the filed copies of P-101 and E-5.
        Assert.Equal({filed(0), filed(2)}, Store.Values(filed(1), "Items"))
    End Sub

    ''' <summary>
    ''' P-101 is reached three ways: through Unit 100, through Area A and through the document. It
    ''' is copied once, and objects are filed before documents.
    ''' </summary>
    <Fact>
    Public Sub ReleaseObjectOnlyCopiesEachItemOnceAndDocumentsAfterObjects()
        Dim store As New Store
        Dim unit As AZQObject = store.Add("Folder", "Unit 100")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101")
        store.Add("PPID", "PID-100", unit).Attribute("Items").Append(p101)
        unit.Attribute("Contents").Append(p101)
        store.Add("Folder", "Area A", unit).Attribute("Contents").Append(p101)

        Dim container As AZQObject = store.Release("objects", unit)(0)

        Assert.Equal({"P-101", "PID-100"}, Store.Names(container))
        Dim filed As List(Of AZQObject) = Store.Values(container, "Contents")
        ' Area A's copied subfolder holds the same copy of P-101, not another one.
        Assert.Equal({filed(0)}, Store.Values(Store.Values(container, "Subfolders")(0), "Contents"))
        Assert.Equal({filed(0)}, Store.Values(filed(1), "Items"))
    End Sub

    <Fact>
    Public Sub RetrieveUpdatesWhatItRetrievedBeforeAndCopiesIntoAFolderTarget()
        Dim store As New Store
        Dim released As AZQObject = store.Add("RetrievableFolder", "Released")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", released)
        store.Server.CurrentSession.Discipline = "Mechanical"
        ' This first auto retrieve makes the copy that the second one will update.
        store.Service.RetrieveAllData(released, store.Server, Nothing)
        ' The released object changes after the first retrieve.
        p101.Attribute("Revision").Value() = "B"

        store.Service.RetrieveAllData(released, store.Server, Nothing)

        Dim copies As List(Of AZQObject) = store.Named("ProcessPlantEquipment", "P-101")
        ' Two P-101s means the original plus one retrieved copy. The second auto retrieve updated
        ' that copy rather than making a new one.
        Assert.Equal(2, copies.Count)
        Assert.Equal(Of Object)("B", copies(1).Attribute("Revision").Value())

        Dim inbox As AZQObject = store.Add("Folder", "Inbox", owner:="Mechanical")
        ' Giving a folder as the target makes a new copy filed in that folder, so the count rises
        ' to 3.
        store.Service.RetrieveAllData(released, store.Server, New Object() {p101.OID.ToString(), inbox.OID.ToString()})

        Dim copy As AZQObject = Assert.Single(Store.Values(inbox, "Contents"))
        Assert.Same(p101, copy.IDWFRetrieveObjectOrContainer())
        Assert.Equal(3, store.Named("ProcessPlantEquipment", "P-101").Count)
    End Sub

    ''' <summary>
    ''' Releasing objects from a folder whose only item belongs to Mechanical, then releasing an
    ''' empty folder, gives the two errors in that order.
    ''' </summary>
    <Fact>
    Public Sub ReleaseReportsNothingReleasableAndNothingToBeReleased()
        Dim store As New Store
        Dim foreign As AZQObject = store.Add("Folder", "Foreign")
        store.Add("ProcessPlantEquipment", "E-1", foreign, owner:="Mechanical")
        store.Release("objects", foreign)
        store.Release("visible", store.Add("Folder", "Empty"))

        Assert.Equal({"error: Nothing to be released.",
                      "error: No releasable equipment, datasheets, summary sheets, or diagrams were found."}, store.Server.Messages)
    End Sub

    <Fact>
    Public Sub RetrieveReportsFoldersItMayNotRetrieveAndListsItCannotMatch()
        Dim store As New Store
        Dim released As AZQObject = store.Add("RetrievableFolder", "Released")
        Dim p101 As AZQObject = store.Add("ProcessPlantEquipment", "P-101", released)
        ' The session is still Process, the owner of the released folder, which gives the first
        ' error.
        store.Service.RetrieveAllData(released, store.Server, Nothing)
        store.Server.CurrentSession.Discipline = "Mechanical"
        ' Plain is a Folder rather than a RetrievableFolder, so it is refused even though
        ' Mechanical does not own it.
        store.Service.RetrieveAllData(store.Add("Folder", "Plain", owner:="Process"), store.Server, Nothing)
        ' Each pair is a source list then a target list. The first pair has two sources for one
        ' target; the next two name a missing source and then a missing target.
        For Each lists As String() In {({p101.OID & ",0", "0"}), ({"999", "0"}), ({p101.OID.ToString(), "999"})}
            store.Service.RetrieveAllData(released, store.Server, CType(lists, Object()))
        Next

        Assert.Equal({"error: Only released folders not owned by your discipline can be retrieved",
                      "error: Only released folders not owned by your discipline can be retrieved",
                      "error: A one-to-one correspondence must exist between retrievable items and their correlated objects",
                      "error: Unable to locate retrievable item 999",
                      "error: Unable to locate correlated object 999"}, store.Server.Messages)
        ' None of the failed retrieves made a copy of P-101.
        Assert.Single(store.Named("ProcessPlantEquipment", "P-101"))
    End Sub
End Class
