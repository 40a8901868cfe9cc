Imports AZDBQuery
Imports IDWFImpl

''' <summary>
''' Plays the server's part: builds a small store for the Process discipline, calls the jobs on
''' IDWFService as the server would, and prints what each call sent and filed.
''' </summary>
Module Program
    ''' <summary>
    ''' The Process discipline owns everything NewObject makes here, so the two releases run as the
    ''' owning discipline. Step 3 switches the session to Mechanical, because the tests show that a
    ''' retrieve by the owning discipline is refused.
    ''' </summary>
    Private ReadOnly Server As New AZQGlobals("Process")
    Private ReadOnly Service As New IDWFService
    ''' <summary>
    ''' This counts the server messages already printed, so Run prints only the ones the latest job
    ''' added.
    ''' </summary>
    Private MessagesShown As Integer = 0

    Sub Main()
        ' The tree is Unit 100, holding P-101 and PID-100 (which shows P-101 in Items), with
        ' subfolder Area A holding V-201.
        Dim unit100 As AZQObject = NewObject("Folder", "FolderName", "Unit 100")
        ' The multiple-selection test shows a release naming its container after a folder whose
        ' EBSOrSBS is not True.
        unit100.Attribute("EBSOrSBS").Value() = False
        Dim areaA As AZQObject = NewObject("Folder", "FolderName", "Area A")
        unit100.Attribute("Subfolders").Append(areaA)
        Dim p101 As AZQObject = NewObject("ProcessPlantEquipment", "ItemNumber", "P-101")
        Dim pid100 As AZQObject = NewObject("PPID", "DocumentName", "PID-100")
        pid100.Attribute("Items").Append(p101)
        unit100.Attribute("Contents").Append(p101)
        unit100.Attribute("Contents").Append(pid100)
        areaA.Attribute("Contents").Append(NewObject("ProcessPlantEquipment", "ItemNumber", "V-201"))

        Console.WriteLine("1. ReleaseDataVisible on Unit 100")
        ' The arguments are the revision, the discipline word that goes into the container's name,
        ' and a comma-separated OID list, left empty here.
        Run(Sub() Service.ReleaseDataVisible(unit100, Server, New Object() {"Construction Release", "piping", ""}))
        Console.WriteLine("2. ReleaseObjectOnly on P-101")
        Run(Sub() Service.ReleaseObjectOnly(p101, Server, New Object() {"Issued for Design", "mechanical", ""}))

        Console.WriteLine("3. RetrieveAllData by Mechanical on the first dated release folder")
        Server.CurrentSession.Discipline = "Mechanical"
        Dim released As AZQObject = FindFolder("Released Documents and Data")
        ' Attribute values are numbered from 1, and each release appends its dated container as a
        ' new subfolder, so Value(1) is the container made by step 1.
        Dim firstRelease As AZQObject = CType(released.Attribute("Subfolders").Value(1), AZQObject)
        ' The store hands out consecutive OIDs from 1001. Skipping every OID in use leaves
        ' firstMade on the first OID the retrieve will create.
        Dim firstMade As Integer = 1001
        While Server.ObjectStore.ObjectExists(firstMade)
            firstMade += 1
        End While
        ' Passing Nothing as args selects auto retrieve.
        Run(Sub() Service.RetrieveAllData(firstRelease, Server, Nothing))
        Console.WriteLine("made by the retrieve:")
        ' Objects made by the retrieve have consecutive OIDs, so the walk stops at the first OID
        ' that does not exist yet.
        While Server.ObjectStore.ObjectExists(firstMade)
            Dim made As AZQObject = Server.ObjectStore.FindObject(firstMade)
            firstMade += 1
            ' IDWFRetrieveObjectOrContainer gives the first object in References, which is the
            ' released object the copy came from. The Items count shows whether a retrieved
            ' document shows the retrieved items.
            Console.WriteLine("  " & made.Class.Name & " " & made.DisplayName() & " (" & made.OID & "), retrieved from " &
                              made.IDWFRetrieveObjectOrContainer().OID & ", shows " & made.Attribute("Items").Count & " item(s)")
        End While
    End Sub

    Private Function NewObject(className As String, nameAttribute As String, name As String) As AZQObject
        Dim created As AZQObject = Server.ObjectStore.CreateObject(className)
        created.Attribute(nameAttribute).Value() = name
        created.Attribute("OwningDiscipline").Value() = "Process"
        Return created
    End Function

    Private Function FindFolder(name As String) As AZQObject
        ' This returns the first object of Folder or a derived class whose FolderName equals name,
        ' or Nothing.
        Return Server.ClassStore.FindClass("Folder").Members.FindMatchingObject("FolderName", name)
    End Function

    ''' <summary>Calls a job, reports what it throws as the server would, then prints the messages it
    ''' sent and the tree under "Released Documents and Data".</summary>
    Private Sub Run(job As Action)
        ' A throwing job is reported like any other, so the remaining steps still run.
        Try
            job()
        Catch ex As Exception
            Console.WriteLine("the job threw: " & ex.Message)
        End Try
        Console.WriteLine("messages sent: " & (Server.Messages.Count - MessagesShown))
        For index As Integer = MessagesShown To Server.Messages.Count - 1
            Console.WriteLine("  " & Server.Messages(index))
        Next
        MessagesShown = Server.Messages.Count
        Dim released As AZQObject = FindFolder("Released Documents and Data")
        ' The folder exists only after a release has made it, so it is Nothing before the first
        ' job succeeds.
        If released IsNot Nothing Then PrintTree(released, "  ")
    End Sub

    ''' <summary>
    ''' Contents is printed before Subfolders are recursed, with each level indented two more
    ''' spaces.
    ''' </summary>
    Private Sub PrintTree(folder As AZQObject, indent As String)
        Console.WriteLine(indent & "[" & folder.DisplayName() & "]")
        Dim contents As AZQAttribute = folder.Attribute("Contents")
        For index As Integer = 1 To contents.Count
            Dim item As AZQObject = CType(contents.Value(index), AZQObject)
            Console.WriteLine(indent & "  " & item.DisplayName() & " (" & item.OID & ")")
        Next
        Dim subfolders As AZQAttribute = folder.Attribute("Subfolders")
        For index As Integer = 1 To subfolders.Count
            PrintTree(CType(subfolders.Value(index), AZQObject), indent & "  ")
        Next
    End Sub
End Module
