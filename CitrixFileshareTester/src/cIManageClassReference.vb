''' <summary>
''' One row of the class reference list, pairing a Evlavel class and its description with an
''' IManage class and folder.
''' </summary>
Public Class cIManageClassReference
    Public Property EvlavelClass() As String
    Public Property EvlavelClassDescription() As String
    Public Property IManageClass() As String
    Public Property IManageFolder() As String
    ''' <summary>
    ''' Returns a list that is empty, never Nothing, when the statement lookup or query throws or
    ''' the first table lacks EvlavelClass or IManageFolder. Only those two columns are tested, so
    ''' EvlavelClassDescription and IManageClass must also be present, otherwise reading them raises
    ''' an exception out of this function.
    ''' </summary>
    Public Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
        Dim dsClasses As DataSet = Nothing
        Dim listClasses As New List(Of cIManageClassReference)
        Dim sSQL As String
        Dim oClass As cIManageClassReference
        Dim drRow As DataRow

        Try
            sSQL = ResCode.GetSQLStatement("ListIManageClassReferences")
            ' Errors from fetching or running the statement are swallowed, leaving dsClasses as
            ' Nothing and going straight to the empty return.
            dsClasses = DBCode.FillDataSetFromSQLStatement(sSQL)
        Catch
        End Try

        If Not dsClasses Is Nothing Then
            If Not dsClasses.Tables Is Nothing Then
                If dsClasses.Tables.Count > 0 Then
                    If Not dsClasses.Tables(0).Columns Is Nothing Then
                        If (dsClasses.Tables(0).Columns.Contains("EvlavelClass") AndAlso dsClasses.Tables(0).Columns.Contains("IManageFolder")) Then
                            If Not dsClasses.Tables(0).Rows Is Nothing Then
                                If dsClasses.Tables(0).Rows.Count > 0 Then
                                    For Each drRow In dsClasses.Tables(0).Rows
                                        oClass = New cIManageClassReference()
                                        ' Each cell is converted with ToString, so a DBNull value
                                        ' is stored as an empty string rather than Nothing.
                                        oClass.EvlavelClass = drRow.Item("EvlavelClass").ToString()
                                        oClass.EvlavelClassDescription = drRow.Item("EvlavelClassDescription").ToString()
                                        oClass.IManageClass = drRow.Item("IManageClass").ToString()
                                        oClass.IManageFolder = drRow.Item("IManageFolder").ToString()
                                        listClasses.Add(oClass)
                                    Next

                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Try
                ' Disposed after the copy, since the returned objects hold only strings, not rows.
                dsClasses.Dispose()
            Catch
            End Try
            dsClasses = Nothing
        End If
        Return listClasses
    End Function

End Class
