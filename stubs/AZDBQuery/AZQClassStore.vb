' Stand-in for the host server's object-store API (AZDBQuery): the store's schema, a fixed table
' of classes and their parents.
Public Class AZQClassStore
    Private Shared ReadOnly Schema As String(,) = {
        {"FolderBase", Nothing}, {"Folder", "FolderBase"}, {"PbsV2Container", "FolderBase"},
        {"RetrievableFolder", "Folder"}, {"ProcessPlantEquipment", Nothing},
        {"Pipe", "ProcessPlantEquipment"}, {"ControlEquipment", "ProcessPlantEquipment"},
        {"MechanicalComponent", "ProcessPlantEquipment"}, {"Bubbles", "ProcessPlantEquipment"},
        {"Loop", "ProcessPlantEquipment"}, {"Document", Nothing}, {"Datasheet", "Document"},
        {"Diagram", "Document"}, {"PFD", "Diagram"}, {"PPID", "Diagram"}}
    Private ReadOnly mClasses As New Dictionary(Of String, AZQClass)

    Friend Sub New(store As AZQObjectStore)
        For row As Integer = 0 To Schema.GetUpperBound(0)
            Dim parent As AZQClass = If(Schema(row, 1) Is Nothing, Nothing, mClasses(Schema(row, 1)))
            mClasses.Add(Schema(row, 0), New AZQClass(Schema(row, 0), parent, store))
        Next
    End Sub

    Public Function FindClass(name As String) As AZQClass
        Dim found As AZQClass = Nothing
        mClasses.TryGetValue(name, found)
        Return found
    End Function
End Class
