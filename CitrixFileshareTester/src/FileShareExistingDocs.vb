''' <summary>
''' Caches document lists per doc folder, keyed by track reference, so repeated lookups in one
''' folder call DocumentListItem.GetDocumentList only once. Reset must run before GetDocument,
''' because the shared dictionary is only created there. A folder whose list comes back Nothing is
''' not cached and is fetched again on the next lookup.
''' </summary>
Public Class FileShareExistingDocs
    Private Shared moDocFolders As Dictionary(Of Integer, Dictionary(Of Integer, DocumentListItem))

    Public Shared Sub Reset()
        moDocFolders = New Dictionary(Of Integer, Dictionary(Of Integer, DocumentListItem))
    End Sub
    Private Shared Sub SetDocFolder(ByVal nDocFolderID As Integer, ByVal sMatterCode As String)
        Dim oDIs As List(Of DocumentListItem)
        Dim oDI As DocumentListItem
        Dim oDocsByTrackRef As Dictionary(Of Integer, DocumentListItem)

        If moDocFolders.ContainsKey(nDocFolderID) = True Then Exit Sub

        oDIs = DocumentListItem.GetDocumentList(sMatterCode, nDocFolderID)

        If oDIs IsNot Nothing Then
            oDocsByTrackRef = New Dictionary(Of Integer, DocumentListItem)

            For Each oDI In oDIs
                ' Dictionary.Add throws if two items in one folder share a track reference.
                oDocsByTrackRef.Add(oDI.TrackReference, oDI)
            Next
            moDocFolders.Add(nDocFolderID, oDocsByTrackRef)
        End If
    End Sub

    Public Shared Function GetDocument(ByVal nDocFolderID As Integer, ByVal nTrackReference As Integer, sMatterCode As String) As DocumentListItem
        If moDocFolders.ContainsKey(nDocFolderID) = False Then SetDocFolder(nDocFolderID, sMatterCode)

        If moDocFolders.ContainsKey(nDocFolderID) = False Then Return Nothing
        If moDocFolders(nDocFolderID).ContainsKey(nTrackReference) = False Then Return Nothing

        Return moDocFolders(nDocFolderID).Item(nTrackReference)
    End Function

End Class
