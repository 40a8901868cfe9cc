''' <summary>
''' FolderName values that locate, or name when created, the release root folders.
''' </summary>
Public Class FolderNames

    Public Const InformationStatus As String = "Information by Status"
    Public Const ReleaseDoc As String = "Released Documents and Data"

End Class
