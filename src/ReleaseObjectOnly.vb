' Releases a set of items by copying each one into one or more target folders. The constructor
' builds a ReleaseMethod from the caller's object, server and arguments. Release runs three checks
' on it in turn and stops at the first failure, sending an error message through the server. It
' then takes the releasable items, folder map and folder list, and calls ReleaseData only when all
' three are non-empty. ReleaseData copies non-Document objects first and Document objects second,
' so the association collection built in the first pass is already filled when documents set their
' internal associations.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Diagnostics
Imports AZDBQuery

Public Class ReleaseObjectOnly
    Implements IDisposable

#Region "Class Variables"
    Private mRelease As ReleaseMethod = Nothing
    Private mItems As AZQObjectCollection = Nothing
    Private mLists As AZQObjectCollection = Nothing
    ''' <summary>
    ''' Maps an item's OID to an ArrayList of positions in mLists; each position names a folder that
    ''' receives the item's copy.
    ''' </summary>
    Private mMap As IDictionary = Nothing
    ''' <summary>
    ''' Holds the root folder and every first-pass copy; it is passed to each document copy in the
    ''' second pass.
    ''' </summary>
    Private massociationObjects As AZQObjectCollection = Nothing
    Private mServer As AZQGlobals = Nothing
#End Region

#Region "Constructors"
    Public Sub New(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef arguments As System.Array)
        mRelease = New ReleaseMethod(self, server, arguments)
        mServer = server
    End Sub
#End Region

#Region "Implement IDisposable Interface"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mMap = Nothing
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
    Public Sub Release()
        Try
            If Not mRelease.IsValidReleaseItem Then
                mServer.SendErrorMessage("No releasable equipment, datasheets, summary sheets, or diagrams were found.")
                Exit Sub
            End If

            If Not mRelease.HasReleaseDocumentRootFolder Then
                mServer.SendErrorMessage("The ""Release Document and Data"" folder is not found.")
                Exit Sub
            End If

            If Not mRelease.gettingReleaseStuffSuccess Then
                mServer.SendErrorMessage("Can not find Releaseable Object in Server Object Store")
                Exit Sub
            End If

            mItems = mRelease.ReleasableItem
            mMap = mRelease.FolderMap
            mLists = mRelease.FolderList

            ' Items, folders and map entries must all be present; the association collection is
            ' made fresh here so each run starts from an empty set.
            If mItems.Count > 0 AndAlso mLists.Count > 0 AndAlso mMap.Count > 0 Then
                massociationObjects = mServer.NewObjectCollection()
                ReleaseData()
            Else
                mServer.SendErrorMessage("Nothing to be released.")
                Exit Sub
            End If

        Catch e As Exception
            ' Only the original message is carried over, prefixed with the class name; the
            ' original exception's type and stack trace are not kept.
            Throw New Exception("IDWFService-ReleaseObjectOnly Release Error " + e.Message)
        End Try
    End Sub

    Private Sub ReleaseData()
        Dim rootFolder As AZQObject = Nothing
        Dim pObj As AZQObject = Nothing
        Dim bInThisPass As Boolean
        Dim i As Integer = 0
        Dim targetFolderList As ArrayList
        Dim dirty As AZQAttribute = Nothing
        Dim copiedObj As AZQObject = Nothing

        Try
            ' The first folder in the list is treated as the root; adding it before any copy puts
            ' it in the collection that second-pass documents receive.
            rootFolder = mLists.Item(1)
            'modify 6.2SP3P2 missing relation ObjectContainedBy
            If Not rootFolder Is Nothing Then massociationObjects.Append(rootFolder)

            ' Pass 1 takes objects not derived from Document and pass 2 takes documents, so each
            ' document is copied only after every non-document copy exists.
            For i = 1 To 2
                For Each pObj In mItems 'the object could be either external document or internal object

                    bInThisPass = False

                    If (i = 1) Then
                        If Not pObj.IsDerivedFrom("Document") Then
                            bInThisPass = True
                        End If
                    Else
                        If pObj.IsDerivedFrom("Document") Then
                            bInThisPass = True
                        End If
                    End If

                    If bInThisPass Then

                        ' In pass 2 only documents get this far, so the test comes down to the
                        ' pass number; Dirty is cleared only when the object has that attribute.
                        If (i = 2) And pObj.IsDerivedFrom("Document") Then 'reset dirty attribute
                            dirty = pObj.Attribute("Dirty", 0)
                            If Not dirty Is Nothing Then dirty.Value() = False 'IDWF6.4.1
                        End If

                        copiedObj = pObj.Class.CreateIDWFObjectForCopy(pObj)
                        ' Example: if the map holds {1, 3} for this OID, the copy is appended to
                        ' the Contents of the first and third folders in mLists.
                        targetFolderList = CType(mMap.Item(pObj.OID), ArrayList)

                        For Each folderIndex As Object In targetFolderList
                            mLists.Item(Convert.ToInt32(folderIndex)).Attribute("Contents").Append(copiedObj)
                        Next
                        pObj.IDWFSetReferences(copiedObj)

                        ' Documents also take attribute values and internal associations from the
                        ' source, using the collection filled in pass 1; non-document copies are
                        ' only added to that collection.
                        If i = 2 Then
                            copiedObj.IDWFCopyAttributes(pObj)
                            copiedObj.IDWFSetInternalAssociations(pObj, massociationObjects, False)
                        Else
                            'modify 6.2SP3P2 missing relation ObjectContainedBy
                            massociationObjects.Append(copiedObj)
                        End If
                    End If

                Next pObj
            Next i

        Catch e As Exception
            Throw New Exception("ReleaseObjectOnly ReleaseData Error " + e.Message)
        End Try
    End Sub

    Public Sub Release(ByRef obj As AZQObject)
        If obj Is Nothing Then Exit Sub
        Dim oid As Long
        Try
            oid = obj.OID
        Catch e As Exception
            Trace.WriteLine(e.Message)
        End Try
    End Sub
#End Region

End Class
