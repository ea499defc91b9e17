' Copies a file to a resolved destination and, depending on a configuration switch and the file
' extension, routes Word, Excel and PowerPoint files through their Office applications so tracking
' properties can be written into the copy. CopyToNewPath opens the source, passes its custom
' property collection to SaveEvlavelProperties, for Word also calls UpdateDocFields, then saves to
' the new path. Any failure on the Office route falls back to a plain file copy, so a copy can
' land without the properties. On both success and failure paths, each COM object the route holds
' a reference to is released and the application quit.
Imports GalvoNix
''' <summary>
''' Copies case documents into the file store, stamping Evlavel properties on Office files on the
''' way.
''' </summary>
Public Class DocItem


    ''' <summary>
    ''' Returns True when the file ends up at the new path by either route, and False when the
    ''' folder check or the final plain copy fails. sExtension is matched exactly against names
    ''' without a dot, so a value such as ".DOCX" falls to the plain-copy branch. The source is only
    ''' opened and saved elsewhere, never written back.
    ''' </summary>
    Public Shared Function CopyToNewPath(ByVal sOldPath As String, ByVal sNewPath As String, _
                                          ByVal sExtension As String, ByVal nTrackRef As Integer, _
                                          ByVal sMatter As String) As Boolean
        Dim bResult As Boolean = False
        ' The destination is rewritten before use, so the folder check and every later copy or
        ' save act on the returned form, not the caller's string.
        sNewPath = Globals.GetUNCPath(sNewPath)

        'If we can't access the path in FileShare, abort now
        If Not Globals.CheckAndCreatePath(sNewPath) Then
            Return False
        End If

        'abort now if configuration setting says only copy, don't open/save/update custom properties
        If Globals.GetConfigurationSetting("UpdateDocFieldsOnCopy") = "N" Then
            Try
                ' File.Copy with two arguments does not overwrite, so an existing file at the new
                ' path makes this log and return False.
                System.IO.File.Copy(sOldPath, sNewPath)
            Catch ex As Exception
                Globals.WriteEventLogError("DocItem.CopyToNewPath - Copy, no update", ex)
                Return False
            End Try
            Return True
        End If

        ' Names the step in progress so the catch blocks can log which call failed; the Word
        ' branch reassigns it before each call, while Excel and PowerPoint set it once.
        Dim sMessage As String = ""

        'Save the current version in the new location
        Select Case sExtension
            ' This is the only branch that refreshes fields, since UpdateDocFields takes a Word
            ' document.
            Case "DOC", "DOCX", "RTF"
                'Try to open and update the document in the new location
                Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
                Dim oDocW As Microsoft.Office.Interop.Word.Document = Nothing
                Try
                    sMessage = "launch word"
                    oWord = New Microsoft.Office.Interop.Word.Application

                    sMessage = "open original document"
                    ' The original is opened and then saved under the new path with SaveAs, so
                    ' property and field changes reach only the copy.
                    oDocW = oWord.Documents.Open(sOldPath)
                    sMessage = "save evlavel properties"
                    ' The version is always passed as 1, so every copy is stamped version 1
                    ' whatever the source carried.
                    DocItem.SaveEvlavelProperties(oDocW.CustomDocumentProperties, nTrackRef, sMatter, 1)

                    'Now update doc fields
                    sMessage = "update document fields"
                    DocItem.UpdateDocFields(oDocW)
                    sMessage = "save to new location"
                    oDocW.SaveAs(sNewPath)
                    sMessage = "close document"
                    oDocW.Close(False)
                    sMessage = "marshal release doc"
                    ' The document is released before Word quits and the application last,
                    ' dropping the runtime's COM references so they do not keep the Word process
                    ' alive.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocW)
                    sMessage = "quit application"
                    oWord.Quit(False)
                    sMessage = "marshal release app"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                    oDocW = Nothing
                    oWord = Nothing
                    bResult = True


                Catch ex As Exception
                    Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                    ' Cleanup mirrors the success path, each call in its own empty Try so a failed
                    ' Close still lets the release and Quit run.
                    If Not oDocW Is Nothing Then
                        Try
                            oDocW.Close(False)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocW)
                        Catch
                        End Try
                        oDocW = Nothing
                    End If
                    If Not oWord Is Nothing Then
                        Try
                            oWord.Quit(False)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                        Catch
                        End Try
                        oWord = Nothing
                    End If
                End Try
                ' On any Office failure the file is copied as is, without tracking properties or
                ' refreshed fields, and the function still returns True.
                If Not (bResult) Then
                    Try
                        sMessage = "Try OS copy after Word open and save fail"
                        System.IO.File.Copy(sOldPath, sNewPath)
                    Catch ex As Exception
                        Globals.WriteEventLogError("DocItem.CopyToNewPath - Copy, no update", ex)
                        Return False
                    End Try
                End If

            Case "XLS", "XLSX"
                Dim oExcel As Microsoft.Office.Interop.Excel.Application
                ' The Workbooks collection is kept in its own variable so this intermediate COM
                ' object can be released as well; unreleased references can keep Excel running.
                Dim oWorkbooks As Microsoft.Office.Interop.Excel.Workbooks
                Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
                oExcel = Nothing
                oWorkbooks = Nothing
                oWorkbook = Nothing
                Try
                    sMessage = "Open and save Excel"
                    oExcel = New Microsoft.Office.Interop.Excel.Application
                    oWorkbooks = oExcel.Workbooks
                    oWorkbook = oWorkbooks.Open(sOldPath)
                    DocItem.SaveEvlavelProperties(oWorkbook.CustomDocumentProperties, nTrackRef, sMatter, 1)
                    oWorkbook.SaveAs(sNewPath)
                    oWorkbook.Close(False) ' Close Workbook (without saving again)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWorkbook) ' Release Memory
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWorkbooks)
                    oExcel.Quit() ' Close Application
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcel) ' Release Memory
                    oWorkbook = Nothing
                    oExcel = Nothing
                    bResult = True
                Catch ex As Exception
                    Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                    If Not oWorkbook Is Nothing Then
                        Try
                            oWorkbook.Close(False)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWorkbook)
                        Catch
                        End Try
                        oWorkbook = Nothing
                    End If
                    ' Released whether or not a workbook opened, since the collection is obtained
                    ' before Open can fail.
                    If Not oWorkbooks Is Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWorkbooks)
                        Catch
                        End Try
                    End If
                    If Not oExcel Is Nothing Then
                        Try
                            oExcel.Quit()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcel)
                        Catch
                        End Try
                        oExcel = Nothing
                    End If
                End Try
                If Not (bResult) Then
                    Try
                        sMessage = "Copy Excel after open and save fail"
                        System.IO.File.Copy(sOldPath, sNewPath)
                    Catch ex As Exception
                        Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                        Return False
                    End Try
                End If
            Case "PPT", "PPTX"
                sMessage = "open and save powerpoint"
                Dim oPPT As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                Try
                    oPPT = New Microsoft.Office.Interop.PowerPoint.Application

                    ' The three flags open the file writable, keeping its own name, in a window.
                    oPres = oPPT.Presentations.Open(sOldPath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    DocItem.SaveEvlavelProperties(oPres.CustomDocumentProperties, nTrackRef, sMatter, 1)
                    ' The second argument keeps the default save format; the third is the
                    ' EmbedTrueTypeFonts flag.
                    oPres.SaveAs(sNewPath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
                    oPres.Close()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oPres) ' Release Memory
                    oPPT.Quit() ' Close Application
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oPPT) ' Release Memory
                    oPres = Nothing
                    oPPT = Nothing
                    bResult = True
                Catch ex As Exception
                    Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                    If Not oPres Is Nothing Then
                        Try
                            oPres.Close()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPres)
                        Catch
                        End Try
                        oPres = Nothing
                    End If
                    If Not oPPT Is Nothing Then
                        Try
                            oPPT.Quit()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPPT)
                        Catch
                        End Try
                        oPPT = Nothing
                    End If
                End Try
                If Not (bResult) Then
                    Try
                        sMessage = "copy OS after open save powerpoint fail"
                        System.IO.File.Copy(sOldPath, sNewPath)
                    Catch ex As Exception
                        Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                        Return False
                    End Try
                End If
            Case Else
                Try
                    sMessage = "OS copy for non-office doc"
                    System.IO.File.Copy(sOldPath, sNewPath)
                Catch ex As Exception
                    Globals.WriteEventLogError("DocItem.CopyToNewPath - " & sMessage, ex)
                    Return False
                End Try
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Takes the collection as Object and calls it late-bound because Word, Excel and PowerPoint
    ''' each expose CustomDocumentProperties through their own object model; a Nothing collection
    ''' makes this do nothing. Each of the three values is written as text, added when absent and
    ''' overwritten when present, e.g. nTrackReference 42 is stored as "42".
    ''' </summary>
    Private Shared Sub SaveEvlavelProperties(ByVal oCDP As Object, ByVal nTrackReference As Integer, _
                                              ByVal sMatterCode As String, ByVal nCurrentVersion As Integer)

        Dim oProp As Object = Nothing

        If Not (oCDP Is Nothing) Then
            Try
                ' Item throws when the name is absent; the empty Catch leaves oProp as Nothing,
                ' which selects the Add branch.
                oProp = oCDP.Item("EvlavelTrackReference")
            Catch
            End Try
            ' Each property has its own Try, so a failed write to one does not stop the others.
            Try
                If (oProp Is Nothing) Then
                    oCDP.Add(Name:="EvlavelTrackReference", LinkToContent:=False, Type:=Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=nTrackReference.ToString)
                Else
                    oProp.Value = nTrackReference.ToString
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oProp)
                End If
            Catch
            End Try
            ' Needed because if the next Item lookup throws, a leftover released reference would
            ' send that property down the update branch instead of Add.
            oProp = Nothing

            Try
                oProp = oCDP.Item("EvlavelMatterReference")
            Catch
            End Try
            Try
                If (oProp Is Nothing) Then
                    oCDP.Add(Name:="EvlavelMatterReference", LinkToContent:=False, Type:=Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=sMatterCode)
                Else
                    oProp.Value = sMatterCode
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oProp)
                End If
            Catch
            End Try
            oProp = Nothing
            Try
                oProp = oCDP.Item("EvlavelVersionNumber")
            Catch
            End Try
            Try
                If (oProp Is Nothing) Then
                    oCDP.Add(Name:="EvlavelVersionNumber", LinkToContent:=False, Type:=Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=nCurrentVersion.ToString)
                Else
                    oProp.Value = nCurrentVersion.ToString
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oProp)
                End If
            Catch
            End Try
            oProp = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Refreshes fields in every story of the document; for stories other than the main text,
    ''' NextStoryRange is followed until Nothing so linked stories of the same type, such as headers
    ''' in later sections, are reached too. Any exception ends the walk silently, leaving later
    ''' stories unrefreshed, and a Nothing document returns at once.
    ''' </summary>
    Public Shared Sub UpdateDocFields(ByVal oDocW As Microsoft.Office.Interop.Word.Document)
        If oDocW Is Nothing Then
            Return
        End If
        Dim oRange As Microsoft.Office.Interop.Word.Range
        Try
            For Each oRange In oDocW.StoryRanges
                oRange.Fields.Update()
                If oRange.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory Then
                    While Not (oRange.NextStoryRange Is Nothing)
                        ' Reassigning the loop variable only walks this chain; the For Each
                        ' enumerator still moves on to the next story afterwards.
                        oRange = oRange.NextStoryRange
                        oRange.Fields.Update()
                    End While
                End If
            Next
        Catch

        End Try
        oRange = Nothing
    End Sub

End Class
