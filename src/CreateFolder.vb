Imports AZDBQuery

Public Class CreateFolder
    Implements IDisposable
#Region "Class Level Declarations"
    Private aDisciplineFlag As AZQAttribute = Nothing
    Private aDiscipline As AZQAttribute = Nothing
    Private aFolderName As AZQAttribute = Nothing
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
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


    ''' <summary>
    ''' The result is Nothing if CreateObject failed. A failure after the folder was created, such
    ''' as a Nothing discipline throwing at Length, is traced and thrown.
    ''' </summary>
    Public Function Create(ByRef os As AZQObjectStore, ByVal className As String, ByVal folderName As String, ByVal discipline As String) As AZQObject
        Dim newfolder As AZQObject = Nothing
        Try
            newfolder = os.CreateObject(className)

            ' An empty discipline sets CheckForDiscipline to False instead of setting an owner.
            If discipline.Length > 0 Then
                ' NOTE: This *THE* information that is used when determining ownership of
                'information.  Do no EVER change this in the actual data base.
                'Using the applications setting of only the client can change the information.
                aDiscipline = newfolder.Attribute(FolderAttrs.discipline, Type.Missing)
                aDiscipline.Value(Type.Missing, Type.Missing) = discipline
            Else
                aDisciplineFlag = newfolder.Attribute(FolderAttrs.checkdiscipline, Type.Missing)
                aDisciplineFlag.Value(Type.Missing, Type.Missing) = False
            End If

            aFolderName = newfolder.Attribute(FolderAttrs.name, Type.Missing)
            aFolderName.Value(Type.Missing, Type.Missing) = folderName

        Catch ex As Exception
            ' ignore exception where cannot create more than one root folder
            Trace.WriteLine("FolderCreate Error: " & ex.ToString)
            If newfolder IsNot Nothing Then Throw
        End Try
        Return newfolder
    End Function
End Class
