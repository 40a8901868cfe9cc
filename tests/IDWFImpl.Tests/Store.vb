Imports AZDBQuery

''' <summary>A store of the Process discipline for one test, and the service that the server calls.</summary>
Friend Class Store
    ''' <summary>
    ''' The store starts in the Process discipline. Tests set CurrentSession.Discipline to act as
    ''' another discipline or, as Nothing, to make a release throw.
    ''' </summary>
    Public ReadOnly Server As New AZQGlobals("Process")
    Public ReadOnly Service As New IDWFService

    ''' <summary>A named object owned by owner, filed in folder's Contents, or in its Subfolders for a folder.</summary>
    Public Function Add(className As String, name As String, Optional folder As AZQObject = Nothing, Optional owner As String = "Process") As AZQObject
        Dim created As AZQObject = Server.ObjectStore.CreateObject(className)
        ' Anything derived from FolderBase counts as a folder, including RetrievableFolder and
        ' PbsV2Container.
        Dim isFolder As Boolean = created.IsDerivedFrom("FolderBase")
        ' The name goes into whichever of FolderName, DocumentName or ItemNumber DisplayName reads
        ' for this class, so Named and Names find the object by that name.
        created.Attribute(If(isFolder, "FolderName", If(created.IsDerivedFrom("Document"), "DocumentName", "ItemNumber"))).Value() = name
        created.Attribute("OwningDiscipline").Value() = owner
        ' Folders start as not EBS; only the multiple-selection test sets EBSOrSBS True itself.
        If isFolder Then created.Attribute("EBSOrSBS").Value() = False
        ' Appending an item to Contents also records the folder in the item's Folders attribute.
        If folder IsNot Nothing Then folder.Attribute(If(isFolder, "Subfolders", "Contents")).Append(created)
        Return created
    End Function

    Public Function Release(job As String, target As AZQObject, Optional revision As String = "Construction Release", Optional oids As String = "") As List(Of AZQObject)
        ' The shape is revision, discipline word, then the OID list. The name tests expect
        ' "piping" to appear as "For Piping".
        Dim args As Array = New Object() {revision, "piping", oids}
        ' Any job other than "visible" runs ReleaseObjectOnly.
        If job = "visible" Then Service.ReleaseDataVisible(target, Server, args) Else Service.ReleaseObjectOnly(target, Server, args)
        ' Every release appends its container under Released Documents and Data, so the list is in
        ' release order and Last() is the newest.
        Return Values(Folder("Released Documents and Data"), "Subfolders")
    End Function

    Public Function Folder(name As String) As AZQObject
        Return Server.ClassStore.FindClass("Folder").Members.FindMatchingObject("FolderName", name)
    End Function

    ''' <summary>Every object of the class with that display name.</summary>
    Public Function Named(className As String, name As String) As List(Of AZQObject)
        ' Members covers derived classes in OID order. A copy always has a higher OID than its
        ' source, so Last() picks the newest copy.
        Return Server.ClassStore.FindClass(className).Members.Where(Function(found) found.DisplayName() = name).ToList()
    End Function

    Public Shared Function Values(holder As AZQObject, attributeName As String) As List(Of AZQObject)
        Dim attribute As AZQAttribute = holder.Attribute(attributeName)
        ' Attribute values are numbered from 1; this turns them into a 0-based list.
        Return Enumerable.Range(1, attribute.Count).Select(Function(index) CType(attribute.Value(index), AZQObject)).ToList()
    End Function

    Public Shared Function Names(holder As AZQObject, Optional attributeName As String = "Contents") As String()
        Return Values(holder, attributeName).Select(Function(found) found.DisplayName()).ToArray()
    End Function

    ''' <summary>
    ''' This is the yyyy-MM-dd prefix expected at the start of every container name, evaluated once
    ''' when the class is first used.
    ''' </summary>
    Public Shared ReadOnly Property Today As String = Format(DateTime.Today, "yyyy-MM-dd")
End Class
