''' <summary>
''' Class names for new folders via CreateObject, and tests (IsDerivedFrom or exact class name) that
''' decide which objects a release takes in or skips.
''' </summary>
Public Class ObjectClasses
    Public Const eqp As String = "ProcessPlantEquipment"
    Public Const doc As String = "Document"
    Public Const drawing As String = "Diagram"
    Public Const datasheet As String = "Datasheet"
    Public Const pfd As String = "PFD"
    Public Const ppid As String = "PPID"
    Public Const pbs As String = "PbsV2Container"

    Public Const folder As String = "Folder"
    Public Const retrievablefolder As String = "RetrievableFolder"
    Public Const base As String = "FolderBase"
End Class
