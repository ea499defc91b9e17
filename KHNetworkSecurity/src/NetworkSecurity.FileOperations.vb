' Wraps System.IO.File calls so that each one runs inside an ImpersonationClass context built from
' the target path. Every public method follows the same order: create and start the impersonation,
' reject an empty path with a logged "No path specified" exception, run one file call while
' holding any exception, dispose the impersonation, then rethrow what was held. Because the
' dispose comes before the rethrow, the impersonation object is released on both the success and
' the failure path. The two delete routines also check that the file exists and clear its
' attributes before removing it.
Imports System.IO

Partial Public Class NetworkSecurity


	''' <summary>
	''' Deletes sPath only if it exists. A missing file is not an error: nothing is deleted and
	''' nothing is thrown. bLogError controls logging only for the empty-path, FileInfo, Refresh and
	''' Exists failures. A failure inside File.Delete is rethrown but never logged.
	''' </summary>
	Public Shared Sub DeleteFileHard(ByVal sPath As String, ByVal bLogError As Boolean)


		Dim oEx As Exception = Nothing

		Dim oInfo As FileInfo
		Dim bExists As Boolean
		' Impersonation is created and started before the path is checked, so an empty path also
		' goes through StartImpersonation. Every exit below must dispose it.
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		' The exception is stored in oEx instead of being thrown at once, so the impersonation can
		' be disposed first. The same store, dispose, rethrow sequence repeats at every exit in
		' this file.
		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				oEx = ex1
				If bLogError Then
					LogError(ex1, String.Empty)
				End If

			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				' Throwing the held object from here means the stack trace the caller sees starts
				' at this line, not at the call that failed.
				Throw oEx
			End If

			Exit Sub

		Else
			Try
				oInfo = New System.IO.FileInfo(sPath)
			Catch ex As Exception
				' If the detailed log call itself throws, a second attempt logs without the path.
				' Any failure of that attempt is swallowed, so the original exception still
				' reaches the caller.
				Try
					oEx = ex
					If bLogError Then
						LogError(ex, "FileExists, New FileInfo: " & sPath)
					End If
				Catch
					Try
						If bLogError Then
							LogError(ex, String.Empty)
						End If
					Catch

					End Try

				End Try

				If oImp IsNot Nothing Then
					Try
						oImp.Dispose()
					Catch

					End Try
					oImp = Nothing
				End If

				If oEx IsNot Nothing Then
					Throw oEx
				End If

				Exit Sub
			End Try

			Try
				' Refresh reloads the cached file state, so the Exists check below reflects the
				' disk now rather than when the FileInfo was built.
				oInfo.Refresh()
			Catch ex As Exception
				Try
					oEx = ex
					If bLogError Then
						LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
					End If
				Catch
					Try
						If bLogError Then
							LogError(ex, String.Empty)
						End If
					Catch
					End Try
 
				End Try

				If oImp IsNot Nothing Then
					Try
						oImp.Dispose()
					Catch
					End Try
					oImp = Nothing
				End If

				If oEx IsNot Nothing Then
					Throw oEx
				End If

				Exit Sub
			End Try

			bExists = False
			Try
				bExists = oInfo.Exists
			Catch ex As Exception
				Try
					oEx = ex
					If bLogError Then
						LogError(ex, "FileExists: oInfo.Exists - " & sPath)
					End If
				Catch
					Try
						If bLogError Then
							LogError(ex, String.Empty)
						End If
					Catch

					End Try

				End Try

				If oImp IsNot Nothing Then
					Try
						oImp.Dispose()
					Catch
					End Try
					oImp = Nothing
				End If

				If oEx IsNot Nothing Then
					Throw oEx
				End If

				Exit Sub
			End Try

			oInfo = Nothing

			' Clearing attributes to Normal first stops a ReadOnly flag from making File.Delete
			' fail.
			If bExists Then
				Try
					' A failure here is swallowed. File.Delete still runs, and its exception, if
					' any, is the one rethrown.
					File.SetAttributes(sPath, FileAttributes.Normal)
				Catch
				End Try

				Try
					File.Delete(sPath)
				Catch ex As Exception
					' Captured but not logged, whatever the value of bLogError.
					oEx = ex
				End Try

			End If


			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch

				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End If


	End Sub

	''' <summary>
	''' Deletes sPath under ClientDocumentsSecurityUser, Domain and Password, but only when a
	''' path-based ImpersonationClass reports MustImpersonate as False. When it is True, the probe
	''' object is disposed and the method returns without deleting, logging or throwing. Errors in
	''' the other branch are always logged, because there is no bLogError switch here.
	''' </summary>
	Private Shared Sub DeleteFileHardForCDUser(ByVal sPath As String)


		Dim oEx As Exception = Nothing

		Dim oInfo As FileInfo
		Dim bExists As Boolean
		Dim oImp As ImpersonationClass = Nothing
		' This first instance is never started. It only answers MustImpersonate for sPath and is
		' disposed in both branches.
		oImp = New ImpersonationClass(sPath)

		If oImp.MustImpersonate Then
			Try
				oImp.Dispose()
			Catch

			End Try

		Else
			Try
				oImp.Dispose()

			Catch

			End Try

			' A new instance with an empty path is used so that impersonation depends only on the
			' explicit credentials passed to StartImpersonation.
			oImp = New ImpersonationClass(String.Empty)
			oImp.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)

			' The path check happens after the explicit account is impersonated, so an empty sPath
			' is logged and thrown while that account is active.
			If String.IsNullOrEmpty(sPath) Then
				Try
					Dim ex1 As New Exception("No path specified")
					oEx = ex1
					LogError(ex1, String.Empty)

				Catch

				End Try

				If oImp IsNot Nothing Then
					Try
						oImp.Dispose()
					Catch
					End Try
					oImp = Nothing
				End If

				If oEx IsNot Nothing Then
					Throw oEx
				End If

				Exit Sub

			Else
				Try
					oInfo = New System.IO.FileInfo(sPath)
				Catch ex As Exception
					Try
						oEx = ex
						LogError(ex, "FileExists, New FileInfo: " & sPath)
					Catch
						Try
							LogError(ex, String.Empty)
						Catch

						End Try

					End Try

					If oImp IsNot Nothing Then
						Try
							oImp.Dispose()
						Catch

						End Try
						oImp = Nothing
					End If

					If oEx IsNot Nothing Then
						Throw oEx
					End If

					Exit Sub

				End Try

				Try
					oInfo.Refresh()
				Catch ex As Exception
					Try
						oEx = ex
						LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
					Catch
						Try
							LogError(ex, String.Empty)
						Catch

						End Try

					End Try

					If oImp IsNot Nothing Then
						Try
							oImp.Dispose()
						Catch

						End Try
						oImp = Nothing
					End If

					If oEx IsNot Nothing Then
						Throw oEx
					End If


					Exit Sub

				End Try

				bExists = False
				Try
					bExists = oInfo.Exists
				Catch ex As Exception
					Try
						oEx = ex
						LogError(ex, "FileExists: oInfo.Exists - " & sPath)
					Catch
						Try
							LogError(ex, String.Empty)
						Catch

						End Try

					End Try

					If oImp IsNot Nothing Then
						Try
							oImp.Dispose()
						Catch

						End Try
						oImp = Nothing
					End If

					If oEx IsNot Nothing Then
						Throw oEx
					End If

					Exit Sub

				End Try

				oInfo = Nothing

				If bExists Then
					Try
						' As in DeleteFileHard, an attribute-reset failure is ignored and the
						' Delete result decides the outcome.
						File.SetAttributes(sPath, FileAttributes.Normal)
					Catch

					End Try

					Try
						File.Delete(sPath)
					Catch ex As Exception
						oEx = ex
					End Try

				End If


				If oImp IsNot Nothing Then
					Try
						oImp.Dispose()
					Catch

					End Try
					oImp = Nothing
				End If

				If oEx IsNot Nothing Then
					Throw oEx
				End If

			End If

		End If


	End Sub

	''' <summary>
	''' Returns the whole file as read by File.ReadAllBytes under impersonation. A read failure,
	''' such as a missing file or denied access, is rethrown without logging once the impersonation
	''' is disposed.
	''' </summary>
	Public Shared Function FileReadAllBytes(ByVal sPath As String) As Byte()
		Dim oBytes() As Byte = Nothing
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				' The log call sits in its own Try, so a logging failure cannot stop oEx from
				' being set and thrown.
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return Nothing

		Else
			oBytes = Nothing
			Try
				' The whole file is loaded into one array, so memory use grows with file size.
				oBytes = File.ReadAllBytes(sPath)
				
			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return oBytes

		End If


	End Function

	''' <summary>
	''' Reads the file as text using File.ReadAllText's default encoding handling. Empty-path and
	''' failure behaviour match FileReadAllBytes.
	''' </summary>
	Public Shared Function FileReadAllText(ByVal sPath As String) As String
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return Nothing

		Else
			Dim sText As String = Nothing
			Try
				' On failure sText stays Nothing, but the method never returns it, because oEx is
				' rethrown first.
				sText = File.ReadAllText(sPath)


			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return sText

		End If


	End Function

	''' <summary>
	''' Same as the single-argument overload, but decodes with the caller's encoding instead of the
	''' default.
	''' </summary>
	Public Shared Function FileReadAllText(ByVal sPath As String, ByVal oEncoding As System.Text.Encoding) As String
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return Nothing

		Else

			Dim sText As String = Nothing
			Try
				sText = File.ReadAllText(sPath, oEncoding)


			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return sText

		End If

		

	End Function

	''' <summary>
	''' Creates the file or overwrites it entirely with sText under impersonation. Only the
	''' empty-path case is logged. Write failures are rethrown unlogged after dispose.
	''' </summary>
	Public Shared Sub FileWriteAllText(ByVal sPath As String, ByVal sText As String)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else


			Try
				' An existing file is truncated, not merged. For example, writing "ab" over a
				' 10-character file leaves a 2-character file.
				File.WriteAllText(sPath, sText)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		End If

		
	End Sub

	''' <summary>
	''' Encoding overload of FileWriteAllText. The caller's encoding decides the bytes written and
	''' any preamble.
	''' </summary>
	Public Shared Sub FileWriteAllText(ByVal sPath As String, ByVal sText As String, ByVal oEncoding As System.Text.Encoding)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else

			Try
				File.WriteAllText(sPath, sText, oEncoding)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End If

		
	End Sub
	''' <summary>
	''' Appends sText, creating the file first if it does not exist. The empty-path and failure
	''' handling is the same as FileWriteAllText.
	''' </summary>
	Public Shared Sub FileAppendAllText(ByVal sPath As String, ByVal sText As String)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else


			Try
				File.AppendAllText(sPath, sText)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		End If

		
	End Sub

	''' <summary>
	''' Encoding overload of FileAppendAllText. Appending with an encoding that differs from the
	''' file's existing content is not detected here.
	''' </summary>
	Public Shared Sub FileAppendAllText(ByVal sPath As String, ByVal sText As String, ByVal oEncoding As System.Text.Encoding)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else


			Try
				File.AppendAllText(sPath, sText, oEncoding)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End If

		
	End Sub

	''' <summary>
	''' Replaces the file contents with oBytes under impersonation, creating the file if it is
	''' missing.
	''' </summary>
	Public Shared Sub FileWriteAllBytes(ByVal sPath As String, ByVal oBytes() As Byte)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else
			

			Try
				File.WriteAllBytes(sPath, oBytes)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End If

		
	End Sub

	''' <summary>
	''' Returns the attribute flags of sPath read under impersonation. On an empty path it logs and
	''' throws rather than returning a value.
	''' </summary>
	Public Shared Function FileGetAttributes(ByVal sPath As String) As FileAttributes
		Dim oAttributes As FileAttributes
		
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return Nothing

		Else
			' Nothing for an enum is its zero value, meaning no flags set. It is only returned if
			' GetAttributes succeeds and overwrites it.
			oAttributes = Nothing
			Try
				oAttributes = File.GetAttributes(sPath)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

			Return oAttributes

		End If

		
	End Function

	''' <summary>
	''' Sets the attribute flags of sPath under impersonation, following the same empty-path and
	''' dispose-then-rethrow pattern as the other members.
	''' </summary>
	Public Shared Sub FileSetAttributes(ByVal sPath As String, ByVal oAttributes As FileAttributes)
		Dim oEx As Exception = Nothing
		Dim oImp As ImpersonationClass = New ImpersonationClass(sPath)
		oImp.StartImpersonation()

		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim ex1 As New Exception("No path specified")
				Try

					LogError(ex1, String.Empty)
				Catch

				End Try

				oEx = ex1
			Catch

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If

		Else


			Try
				' The given flags replace the existing set rather than being added to it. For
				' example, passing ReadOnly alone on a Hidden, ReadOnly file clears Hidden.
				File.SetAttributes(sPath, oAttributes)

			Catch ex As Exception
				oEx = ex

			End Try

			If oImp IsNot Nothing Then
				Try
					oImp.Dispose()
				Catch
				End Try
				oImp = Nothing
			End If

			If oEx IsNot Nothing Then
				Throw oEx
			End If
		End If

		
	End Sub

End Class
