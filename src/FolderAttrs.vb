''' <summary>
''' These are attribute names in the store. ReleaseDataVisible, ReleaseObjectOnly and
''' RetrieveAllData also write several of them as literals, so a rename must change both.
''' </summary>
Public Class FolderAttrs
    Public Const name As String = "FolderName"
    Public Const subfolder As String = "Subfolders"
    Public Const ebs As String = "EBSOrSBS"
    Public Const checkdiscipline As String = "CheckForDiscipline"
    Public Const discipline As String = "OwningDiscipline"
    Public Const contents As String = "Contents"
End Class
