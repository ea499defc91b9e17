' Checks a document out for the current handler by registering it through a database procedure,
' copying it into a new folder under LocalPath and recording that copy's path, then returns the
' path the caller should use. Files outside network security skip the checkout, and so does any
' file when UseCheckoutFunctionality is off. For those files the track reference and current
' version are only looked up, and either the original path or FileGetLocal's result is returned.
' Each database step creates a KHData and calls FillDataSet. It reads only the first row of the
' first table, and the connection is closed and disposed before the method returns. Conflicts and
' failures are reported through the class's events, and a checkout already registered is undone
' with UndoCheckoutByTrackReference when a later step fails.
Option Explicit On 

Imports System.IO
Imports GalvoNix

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Returns Nothing when sFile does not exist and sFile itself when it is outside network
    ''' security or the checkout procedure finds no tracked record. It returns FileGetLocal's result
    ''' when checkout is turned off, the full path of the new local copy on success, and
    ''' String.Empty on any error or conflict. npTrackReference and npCurrentVersion are written
    ''' only on the two lookup paths; the checkout path leaves them as the caller passed them.
    ''' </summary>
    Public Shared Function FileCheckout(ByVal sFile As String, ByVal oOwnerWindow As Object, ByVal sCurrentHandler As String, ByRef npTrackReference As Integer, ByRef npCurrentVersion As Integer) As String

        Dim oHandlerParam, oHomeIdentifierParam As System.Data.OleDb.OleDbParameter
        Dim oDataSet As DataSet = Nothing
        Dim oData As KHData = Nothing
        Dim oParameters() As System.Data.OleDb.OleDbParameter
        Dim oTrackReferenceParam, oLastWriteTimeParam, oLocalHostParam, oLocalPathParam As System.Data.OleDb.OleDbParameter
        Dim nTrackReference As Integer
        Dim bSuccess As Boolean
        Dim bFoundFile As Boolean
        Dim oRow As DataRow
        Dim sLocalPath As String
        Dim nResponse As Integer

        Try
            ' A missing file ends the call before any database work and returns Nothing rather
            ' than String.Empty.
            If Not FileExists(sFile) Then
                If oData IsNot Nothing Then
                    Try
                        oData.CloseConnection()
                    Catch ex As Exception

                    End Try
                    Try
                        oData.Dispose()
                    Catch ex As Exception

                    End Try

                    oData = Nothing
                End If

                Return Nothing
            End If

            ' For a file outside network security only the tracking record is read; no checkout is
            ' registered and the original path is returned.
            If Not FileUsesNetworkSecurity(sFile) Then
                If oData Is Nothing Then
                    Try
                        oData = New KHData()
                    Catch ex As Exception

                    End Try
                End If
                oDataSet = Nothing

                oHomeIdentifierParam = New System.Data.OleDb.OleDbParameter("HomeIdentifier", OleDb.OleDbType.VarChar, 500)
                oHomeIdentifierParam.Value = sFile

                oParameters = {oHomeIdentifierParam}

                ' Both outputs are zeroed first, so a failed lookup, an empty result or a zero
                ' TrackReference all report 0 to the caller.
                npTrackReference = 0
                npCurrentVersion = 0

                Try
                    ' A failure here is swallowed and leaves oDataSet as Nothing, so the outputs
                    ' stay 0 and sFile is still returned.
                    oDataSet = oData.FillDataSet("[dbo].[ky_NETSPGetDocumentTrackreference]", oParameters, True)
                Catch ex As Exception

                End Try

                If oDataSet IsNot Nothing Then
                    If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso _
                       oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                        oRow = oDataSet.Tables(0).Rows.Item(0)

                        ' Only the first row is read, and a row whose TrackReference is 0 is
                        ' treated as untracked, leaving both outputs at 0.
                        If oRow("TrackReference") <> 0 Then
                            npTrackReference = oRow("TrackReference")
                            npCurrentVersion = oRow("CurrentVersion")
                        End If

                        oRow = Nothing
                    End If

                    Try
                        oDataSet.Dispose()
                    Catch ex As Exception

                    End Try
                    oDataSet = Nothing
                End If

                If oData IsNot Nothing Then
                    Try
                        oData.CloseConnection()
                    Catch ex As Exception

                    End Try
                    Try
                        oData.Dispose()
                    Catch ex As Exception

                    End Try

                    oData = Nothing
                End If

                Return sFile
            End If
        Catch ex As Exception
            ' Errors from the existence or network-security checks are logged and returned as
            ' String.Empty, which callers can tell apart from the Nothing returned for a missing
            ' file.
            RaiseEvent LogHandledError(ex)
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch e As Exception

                End Try
                Try
                    oData.Dispose()
                Catch e As Exception

                End Try
                oData = Nothing
            End If

            Return String.Empty
        End Try

        ' With checkout turned off, the same lookup fills the two outputs and the file is then
        ' handed to FileGetLocal instead of being checked out here.
        If Not UseCheckoutFunctionality Then
            If oData Is Nothing Then
                Try
                    oData = New KHData()
                Catch ex As Exception

                End Try
            End If
            oDataSet = Nothing

            oHomeIdentifierParam = New System.Data.OleDb.OleDbParameter("HomeIdentifier", OleDb.OleDbType.VarChar, 500)
            oHomeIdentifierParam.Value = sFile

            oParameters = {oHomeIdentifierParam}

            npTrackReference = 0
            npCurrentVersion = 0

            Try
                oDataSet = oData.FillDataSet("[dbo].[ky_NETSPGetDocumentTrackreference]", oParameters, True)
            Catch ex As Exception

            End Try

            If oDataSet IsNot Nothing Then
                If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso _
                   oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                    oRow = oDataSet.Tables(0).Rows.Item(0)

                    If oRow("TrackReference") <> 0 Then
                        npTrackReference = oRow("TrackReference")
                        npCurrentVersion = oRow("CurrentVersion")
                    End If

                    oRow = Nothing
                End If

                Try
                    oDataSet.Dispose()
                Catch ex As Exception

                End Try
                oDataSet = Nothing
            End If
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            ' The connection is closed before FileGetLocal runs, so no KHData from this method
            ' stays open across that call.
            Return FileGetLocal(sFile, oOwnerWindow, sCurrentHandler)
        End If

        Try
            oTrackReferenceParam = New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            ' The value sent is always 0; the track reference used from here on comes from the row
            ' the procedure returns.
            oTrackReferenceParam.Value = 0
            oHomeIdentifierParam = New System.Data.OleDb.OleDbParameter("HomeIdentifier", OleDb.OleDbType.VarChar, 500)
            oHomeIdentifierParam.Value = sFile
            oHandlerParam = New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
            oHandlerParam.Value = sCurrentHandler

            oLastWriteTimeParam = New System.Data.OleDb.OleDbParameter("LastWriteTime", OleDb.OleDbType.Date)
            ' The file's current last write time goes into this parameter, and both later
            ' comparisons read it back from oLastWriteTimeParam.Value.
            oLastWriteTimeParam.Value = FileGetLastWriteTime(sFile)
            oParameters = {oTrackReferenceParam, oHomeIdentifierParam, oHandlerParam, oLastWriteTimeParam}
        Catch e As Exception
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            RaiseEvent LogHandledError(e)
            Return String.Empty
        End Try
        oDataSet = Nothing
        Try
            If oData Is Nothing Then
                Try
                    oData = New KHData()
                Catch ex As Exception

                End Try
            End If
            ' An error here is logged and String.Empty is returned, so the original is not opened
            ' as if it were untracked.
            oDataSet = oData.FillDataSet("[dbo].[ky_NETSPCheckoutDocument]", oParameters, True)
        Catch ex As Exception
            RaiseEvent LogHandledError(ex)
            Try
                oData.CloseConnection()
                oData.Dispose()
            Catch e As Exception

            End Try
            Return String.Empty
        End Try
        ' bSuccess starts True and is cleared only when the returned row shows a conflicting
        ' checkout.
        bSuccess = True
        ' bFoundFile becomes True only when the procedure returns a first row with a nonzero
        ' TrackReference.
        bFoundFile = False
        If oDataSet IsNot Nothing Then
            If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso _
                       oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                oRow = oDataSet.Tables(0).Rows.Item(0)

                If oRow("TrackReference") <> 0 Then
                    nTrackReference = oRow("TrackReference")
                    bFoundFile = True

                    ' A returned record is a conflict when its home identifier or handler differs
                    ' from this call's, when its LastWriteTime is 2 or more seconds from the
                    ' file's, or when it already has a local path. For example, a stored 10:00:00
                    ' against a file time of 10:00:01 gives 1 and matches, while 10:00:03 gives 3
                    ' and conflicts.
                    If oRow("HomeIdentifier") <> sFile Or _
                      oRow("Handler") <> sCurrentHandler Or _
                      (Math.Abs(DateDiff(DateInterval.Second, oRow("LastWriteTime"), oLastWriteTimeParam.Value))) >= 2 Or (Not String.IsNullOrEmpty(oRow("LocalPath"))) Then 'cos who cares who checks it out so long as theres no local copy
                        ' The same handler with a time within 2 seconds raises
                        ' NavigateToOpenDocument with the row's LocalPath. Every other conflict
                        ' raises DocumentAlreadyCheckedOut with the row's HandlerName and
                        ' CheckedOutAt.
                        If oRow("Handler") = sCurrentHandler And Math.Abs(DateDiff(DateInterval.Second, oRow("LastWriteTime"), oLastWriteTimeParam.Value)) < 2 Then
                            RaiseEvent NavigateToOpenDocument(oRow.Item("LocalPath"), oOwnerWindow)
                        Else
                            RaiseEvent DocumentAlreadyCheckedOut(oOwnerWindow, sFile, oRow("HandlerName"), oRow("CheckedOutAt"), nResponse)
                        End If
                        bSuccess = False
                    End If
                End If

                oRow = Nothing
            End If

            Try
                oDataSet.Dispose()
            Catch ex As Exception

            End Try
            oDataSet = Nothing
        End If

        ' With no tracked record the original path is returned, so the document is used in place
        ' without a local copy.
        If Not bFoundFile Then
            If oData IsNot Nothing Then

                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If

            Return sFile
        End If

        ' The conflict has already been raised as an event above, so the caller gets only
        ' String.Empty.
        If Not bSuccess Then
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If

            Return String.Empty
        End If

        If nTrackReference = 0 Then
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            Return String.Empty
        End If

        ' sLocalPath starts as the checkout root from LocalPath. It then becomes the per-checkout
        ' folder and finally the full path of the copy.
        sLocalPath = LocalPath

        Try
            If Not DirectoryExists(sLocalPath) Then
                DirectoryCreate(sLocalPath)
            End If
        Catch e As Exception
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            RaiseEvent LogDebugError(e, "Globals.CheckoutDocument", "Create Checkout Folder")
            ' A folder failure is both logged and raised to the owner window with the folder path
            ' and the error message.
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, e.Message, nResponse)
            Return String.Empty
        End Try

        ' DirectoryCreate can finish without an error and still leave no folder, so existence is
        ' tested again and reported with a fixed message.
        If Not DirectoryExists(sLocalPath) Then
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", nResponse)
            Return String.Empty
        End If

        ' Each checkout gets its own subfolder named from the current tick count. For example,
        ' Ticks of 638000000000000000 gives "Checkout638000000000000000", so the same file name
        ' can be checked out into separate folders.
        sLocalPath = Path.Combine(sLocalPath, "Checkout" & Date.Now.Ticks.ToString)

        Try
            If Not DirectoryExists(sLocalPath) Then
                DirectoryCreate(sLocalPath)
            End If
        Catch e As Exception
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If

            RaiseEvent LogDebugError(e, "Globals.CheckoutDocument", "Create Checkout Folder")
            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, e.Message, nResponse)
            Return String.Empty
        End Try

        If Not DirectoryExists(sLocalPath) Then
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If

            RaiseEvent CannotCheckoutDocumentCreateFolder(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", nResponse)
            Return String.Empty
        End If

        ' The copy keeps the original file name inside that folder, and this full path is the one
        ' recorded and returned.
        sLocalPath = Path.Combine(sLocalPath, Path.GetFileName(sFile))

        Try
            ' Only a failed copy aborts; failures while setting the creation, access or last write
            ' time on the copy are ignored.
            FileCopy(sFile, sLocalPath)
            Try
                FileSetCreationTime(sLocalPath, FileGetCreationTime(sFile))
            Catch ex As Exception

            End Try

            Try
                FileSetLastAccessTime(sLocalPath, FileGetLastAccessTime(sFile))
            Catch ex As Exception

            End Try

            Try
                FileSetLastWriteTime(sLocalPath, FileGetLastWriteTime(sFile))
            Catch ex As Exception

            End Try
        Catch e As Exception
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            Try
                ' The checkout is already registered at this point, so a failed copy is undone by
                ' track reference before the failure is logged and raised.
                UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler)
            Catch ex As Exception

            End Try
            RaiseEvent LogDebugError(e, "Globals.CheckoutDocument", "Copy Local")
            RaiseEvent CannotCheckoutDocumentLocalCopyFail(oOwnerWindow, sLocalPath, e.Message, nResponse)
            Return String.Empty
        End Try

        ' A copy that raised no error but left no file is handled like a failed copy, including
        ' the undo.
        If Not FileExists(sLocalPath) Then
            If oData IsNot Nothing Then
                Try
                    oData.CloseConnection()
                Catch ex As Exception

                End Try
                Try
                    oData.Dispose()
                Catch ex As Exception

                End Try
                oData = Nothing
            End If
            Try
                UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler)
            Catch ex As Exception

            End Try
            RaiseEvent CannotCheckoutDocumentLocalCopyFail(oOwnerWindow, sLocalPath, "No local copy created, no error reported.", nResponse)
            Return String.Empty
        End If

        oTrackReferenceParam = New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
        oTrackReferenceParam.Value = nTrackReference
        oHandlerParam = New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
        oHandlerParam.Value = sCurrentHandler
        oLocalHostParam = New System.Data.OleDb.OleDbParameter("LocalHost", OleDb.OleDbType.VarChar, 100)
        ' The copy is recorded with this machine's name and its full path, keyed by the track
        ' reference taken from the checkout row.
        oLocalHostParam.Value = Environment.MachineName
        oLocalPathParam = New System.Data.OleDb.OleDbParameter("LocalPath", OleDb.OleDbType.VarChar, 500)
        oLocalPathParam.Value = sLocalPath
        oParameters = {oTrackReferenceParam, oHandlerParam, oLocalHostParam, oLocalPathParam}

        ' bSuccess is reset here and set again only if the stored row matches what was sent.
        bSuccess = False

        Try
            If oData Is Nothing Then
                Try
                    oData = New KHData()
                Catch ex As Exception

                End Try
            End If
            ' A failed call leaves oDataSet as Nothing, so bSuccess stays False, the checkout is
            ' undone and String.Empty is returned.
            oDataSet = oData.FillDataSet("[dbo].[ky_NETSPCheckoutDocumentSetLocalPath]", oParameters, True)
        Catch ex As Exception

        End Try

        If oDataSet IsNot Nothing Then
            If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso _
                   oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                oRow = oDataSet.Tables(0).Rows.Item(0)

                ' Success needs the returned row to repeat this call's home identifier, handler
                ' and local path exactly. Its LastWriteTime must also be within 2 seconds of the
                ' value sent to the checkout procedure.
                If oRow("HomeIdentifier") = sFile And oRow("Handler") = sCurrentHandler And Math.Abs(DateDiff(DateInterval.Second, oRow("LastWriteTime"), oLastWriteTimeParam.Value)) < 2 And oRow("LocalPath") = sLocalPath Then
                    bSuccess = True
                End If

                oRow = Nothing
            End If

            Try
                oDataSet.Dispose()
            Catch ex As Exception

            End Try
            oDataSet = Nothing
        End If

        ' The connection is closed on both outcomes before the result is decided, so the undo
        ' below runs without this KHData open.
        If oData IsNot Nothing Then
            Try
                oData.CloseConnection()
            Catch ex As Exception

            End Try
            Try
                oData.Dispose()
            Catch ex As Exception

            End Try
            oData = Nothing
        End If

        ' On success the path of the local copy, not sFile, is returned.
        If bSuccess Then
            Return sLocalPath
        End If

        ' The checkout made above is undone, so the document is not left checked out with no
        ' local path recorded.
        Try
            UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler)
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

End Class
