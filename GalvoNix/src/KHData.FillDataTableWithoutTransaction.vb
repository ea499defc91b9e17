Imports System.Data.OleDb

Partial Public Class KHData
	Implements IDisposable
	'private member used for handling connections and transactions

#Region "Data Query Procedures"

	''' <summary>
	''' Fills a DataTable with the information returned from the procedureName passed in.
	''' </summary>
	''' <param name="procedureName">A string containing the name of the procedure to 
	''' execute.</param>
	''' <param name="parameters">An array containing OleDbParameter objects to
	''' pass to the procedure.  Use Nothing if the procedure needs no parameters.</param>
	''' <param name="bKeepConnectionOpen">A boolean that indicates if the connection
	''' to the database should be kept open.  Setting this to true will leave the 
	''' connection open.  Setting it to false will close the connection.</param>
	''' <returns>A filled DataTable object if successful.  Nothing if failed.</returns>
	Public Function FillDataTableWithoutTransaction(
		ByVal procedureName As String, _
		ByVal parameters As OleDbParameter(), _
		ByVal bKeepConnectionOpen As Boolean) As DataTable
		' Runs the procedure at most twice. If the fill fails, it reconnects once and runs it
		' again. A second failure is thrown to the caller, and a failed reconnect returns Nothing.
		Dim oConn As OleDbConnection
		Dim oCmd As OleDbCommand
		Dim oDA As OleDbDataAdapter
		Dim oDataTable As DataTable = Nothing

		'Make the connection
		oConn = EvlavelConnection()

		If oConn Is Nothing = True Then
			'An error was encountered trying to open the connection to the
			'database.  Return nothing to indicate the failure.
			Return (Nothing)
		End If


		'create command object and assign a procedure
		oCmd = Nothing
		' Failures while building the command or adapter are thrown straight away. They sit
		' outside the retrying Try, so they never trigger the reconnect.
		Try
			oCmd = New OleDbCommand(procedureName, oConn)
			oCmd.CommandType = CommandType.StoredProcedure
			oCmd.CommandTimeout = mnCommandTimeout
		Catch ex As Exception
			Try
				oCmd.Dispose()
			Catch excdp As Exception
				SetKHError(KHErrorCodes.CommandFailure, excdp.ToString & vbNewLine & excdp.Message)
			End Try

			'Something went wrong attempting to create the OleDbCommand object
			'Log the exception and rethrow it
			Try
				' Logging is wrapped so that a failure inside LogError cannot hide the original
				' exception thrown below.
				LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
			Catch excdp2 As Exception
				'Do nothing here, any errors message has already been set.
			End Try
			Throw (ex)
		End Try

		'add parameters if needed
		If parameters Is Nothing = False Then
			' The caller's parameter objects are attached directly. An OleDbParameter can belong
			' to only one parameter collection at a time, so they must be removed again before
			' this command is disposed.
			oCmd.Parameters.AddRange(parameters)
		End If

		'Create the data adapter instance
		oDA = Nothing
		Try
			oDA = New OleDbDataAdapter
			'assign oCmd object to select command 
			oDA.SelectCommand = oCmd
		Catch ex As Exception
			'Something went wrong attempting to create the OleDbDataAdapter object
			'Log the exception and rethrow it
			Try
				LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
			Catch excdp2 As Exception
				'Do nothing here, any errors message has already been set.
			End Try
			SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)

			Try
				If oCmd Is Nothing = False Then
					If oCmd.Parameters Is Nothing = False Then
						' Detaches the caller's parameters so the same array can be added to a
						' later command without ADO.NET rejecting them as already owned.
						While oCmd.Parameters.Count > 0
							oCmd.Parameters.RemoveAt(0)
						End While
					End If
				End If
			Catch

			End Try

			Try
				oCmd.Dispose()
			Catch excdp As Exception
			End Try
			oCmd = Nothing

			'This monster here ensures that we are releasing the resources used by
			'the data adapter when we bail out here.
			Try
				oDA.Dispose()
			Catch excdp As Exception
			End Try
			Throw (ex)
		End Try

		' A connection kept open by an earlier call may already be open, and opening it again
		' would throw. An Open failure here is thrown without a retry.
		If oConn.State <> ConnectionState.Open Then
			oConn.Open()
		End If

		'Fill a data table and close the connection.
		Try
			Try
				' Every fill runs with this 120-second limit, whatever mnCommandTimeout holds.
				oDA.SelectCommand.CommandTimeout = 120
				' AddWithKey loads key information, so the returned table gets its primary key.
				' Passthrough keeps the source column names as they are.
				oDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
				oDA.MissingMappingAction = MissingMappingAction.Passthrough
				oDataTable = New DataTable
				oDA.Fill(oDataTable)


			Catch ex As Exception
				'Log the exception and exit the procedure.
				SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)

				Try
					LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
				Catch excdp2 As Exception
					'Do nothing here, any errors message has already been set.
				End Try

				Try
					oDataTable.Dispose()
				Catch excdp As Exception
				End Try
				oDataTable = Nothing

				Try
					If oCmd Is Nothing = False Then
						If oCmd.Parameters Is Nothing = False Then
							While oCmd.Parameters.Count > 0
								oCmd.Parameters.RemoveAt(0)
							End While
						End If
					End If
				Catch

				End Try

				Try
					oCmd.Dispose()
				Catch excdp As Exception
				End Try
				oCmd = Nothing

				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oDA.Dispose()
				Catch excdp As Exception
				End Try

				'close the connection at this point
				Try
					' After a failed fill the connection is disposed even when bKeepConnectionOpen
					' is True, so the retry below has to get a fresh one.
					oConn.Dispose()
				Catch excdp As Exception
				End Try

				' This rethrow does not leave the method. The outer Catch receives it and starts
				' the single retry.
				Throw (ex)
			Finally
				' Runs on success and on failure. The command and adapter may already be disposed
				' by the Catch above, which is why each Dispose is wrapped.
				If bKeepConnectionOpen = False Then
					Try
						If oConn.State = ConnectionState.Open Then
							oConn.Close()
						End If
					Catch

					End Try
				End If

				' On success this is the only place the caller's parameters are detached. That
				' leaves the array free for reuse in the next call.
				Try
					If oCmd Is Nothing = False Then
						If oCmd.Parameters Is Nothing = False Then
							While oCmd.Parameters.Count > 0
								oCmd.Parameters.RemoveAt(0)
							End While
						End If
					End If
				Catch

				End Try

				Try
					oCmd.Dispose()
				Catch

				End Try
				' Setting this to Nothing means the retry path always builds a new command rather
				' than reusing this one.
				oCmd = Nothing

				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oDA.Dispose()
				Catch

				End Try

				' With bKeepConnectionOpen True the connection is neither closed nor disposed, and
				' it stays open after the method returns.
				If bKeepConnectionOpen = False Then
					Try
						oConn.Dispose()
					Catch

					End Try
				End If
			End Try

			'Return the contents of oDataTable
			Return (oDataTable)
		Catch oex As Exception
			'In this case we've had a problem with the connection.  We're going to try
			're-establishing the connection.  If successful we'll re-execute the command.
			'If it is unsuccessful we exit this function and leave it unhandled.
			Try
				' Errors are ignored here. The method still goes on to request a new connection.
				CloseConnection()
			Catch

			End Try

			'Attempt to re-establish the connection
			oConn = EvlavelConnection()
			'If it fails return Nothing indicating an error
			If oConn Is Nothing = True Then
				' The exception from the first attempt is swallowed here, so the caller sees only
				' Nothing.
				Return (Nothing)
			End If

			' The finally block has already removed the parameters and cleared oCmd, so this
			' normally finds nothing to do.
			If oCmd Is Nothing = False Then
				If oCmd.Parameters Is Nothing = False Then
					While oCmd.Parameters.Count > 0
						oCmd.Parameters.RemoveAt(0)
					End While
				End If
			End If

			'create command object and assign a procedure
			oCmd = Nothing
			Try
				oCmd = New OleDbCommand(procedureName, oConn)
				oCmd.CommandType = CommandType.StoredProcedure
				oCmd.CommandTimeout = mnCommandTimeout
			Catch ex As Exception
				Try
					oCmd.Dispose()
				Catch excdp As Exception
					SetKHError(KHErrorCodes.CommandFailure, excdp.ToString & vbNewLine & excdp.Message)
				End Try

				'Something went wrong attempting to create the OleDbCommand object
				'Log the exception and rethrow it
				Try
					LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
				Catch excdp2 As Exception
					'Do nothing here, any errors message has already been set.
				End Try
				Throw (ex)
			End Try

			'add parameters if needed
			If parameters Is Nothing = False Then
				' This succeeds only because the first command no longer owns these parameter
				' objects.
				oCmd.Parameters.AddRange(parameters)
			End If

			'Create the data adapter instance
			oDA = Nothing
			Try
				oDA = New OleDbDataAdapter
				'assign oCmd object to select command 
				oDA.SelectCommand = oCmd
			Catch ex As Exception
				'Something went wrong attempting to create the OleDbDataAdapter object
				'Log the exception and rethrow it
				Try
					LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
				Catch excdp2 As Exception
					'Do nothing here, any errors message has already been set.
				End Try
				SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)

				Try
					If oCmd Is Nothing = False Then
						If oCmd.Parameters Is Nothing = False Then
							While oCmd.Parameters.Count > 0
								oCmd.Parameters.RemoveAt(0)
							End While
						End If
					End If
				Catch

				End Try

				Try
					oCmd.Dispose()
				Catch excdp As Exception
				End Try
				oCmd = Nothing

				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oDA.Dispose()
				Catch excdp As Exception
				End Try
				Throw (ex)
			End Try

			If oConn.State <> ConnectionState.Open Then
				oConn.Open()
			End If

			Try
				oDA.SelectCommand.CommandTimeout = 120
				oDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
				oDA.MissingMappingAction = MissingMappingAction.Passthrough
				oDataTable = New DataTable
				' This is the second and last attempt. A failure here is logged again and rethrown
				' to the caller.
				oDA.Fill(oDataTable)
			Catch ex As Exception
				'Log the exception and exit the procedure.
				SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)

				Try
					LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
				Catch excdp2 As Exception
					'Do nothing here, any errors message has already been set.
				End Try

				Try
					oDataTable.Dispose()
				Catch excdp As Exception
				End Try
				oDataTable = Nothing

				Try
					If oCmd Is Nothing = False Then
						If oCmd.Parameters Is Nothing = False Then
							While oCmd.Parameters.Count > 0
								oCmd.Parameters.RemoveAt(0)
							End While
						End If
					End If
				Catch

				End Try

				Try
					oCmd.Dispose()
				Catch excdp As Exception
				End Try
				oCmd = Nothing

				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oDA.Dispose()
				Catch excdp As Exception
				End Try

				'close the connection at this point
				Try
					oConn.Dispose()
				Catch excdp As Exception
				End Try

				Throw (ex)
			Finally
				If bKeepConnectionOpen = False Then
					Try
						If oConn.State = ConnectionState.Open Then
							oConn.Close()
						End If
					Catch

					End Try
				End If

				Try
					If oCmd Is Nothing = False Then
						If oCmd.Parameters Is Nothing = False Then
							While oCmd.Parameters.Count > 0
								oCmd.Parameters.RemoveAt(0)
							End While
						End If
					End If
				Catch

				End Try

				Try
					oCmd.Dispose()
				Catch

				End Try
				oCmd = Nothing

				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oDA.Dispose()
				Catch

				End Try

				If bKeepConnectionOpen = False Then
					Try
						oConn.Dispose()
					Catch

					End Try
				End If
			End Try

			'Return the contents of oDataTable
			Return (oDataTable)
		End Try

	End Function

	''' <summary>
	''' The FillDataTableWithoutTransaction function fills a DataTable with the information
	''' returned from the procedureName passed in. 
	''' </summary>
	''' <param name="procedureName">A string containing the name of the procedure to 
	''' execute.</param>
	''' <param name="parameters">An array containing OleDbParameter objects to
	''' pass to the procedure.  Use Nothing if the procedure needs no parameters.</param>
	''' <returns>A filled DataTable object if successful.  Nothing if failed.</returns>
	Public Function FillDataTableWithoutTransaction(ByVal procedureName As String, _
	 ByVal parameters As OleDbParameter()) As DataTable
		' Omitting bKeepConnectionOpen leaves the connection open after the call.
		Return (FillDataTableWithoutTransaction(procedureName, parameters, True))
	End Function

	''' <summary>
	''' The FillDataTableWithoutTransaction function fills a DataTable with the information
	''' returned from the procedureName passed in. 
	''' </summary>
	''' <param name="procedureName">A string containing the name of the procedure to 
	''' execute.</param>
	''' <returns>A filled DataTable object if successful.  Nothing if failed. Without parameters and transaction</returns>
	Public Function FillDataTableWithoutTransaction(ByVal procedureName As String) As DataTable
		Return (FillDataTableWithoutTransaction(procedureName, Nothing, True))

	End Function
	''' <summary>
	''' Fills a DataSet with the information returned from the procedureName passed in.  
	''' </summary>
	''' <param name="procedureName">A string containing the name of the procedure to 
	''' execute.</param>
	''' <returns>A filled Dataset object if successful.  Nothing if failed.</returns>
	Public Function FillDataSet(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet
		' Same flow as FillDataTableWithoutTransaction, with two differences. No parameters are
		' passed, so none need detaching. The fill runs inside a transaction at moIsolationLevel.
		' Only one reconnect and retry is made.
		Dim oConn As OleDbConnection
		Dim oCmd As OleDbCommand
		Dim oDA As OleDbDataAdapter
		Dim oDS As DataSet = Nothing

		'Make the connection
		oConn = EvlavelConnection()

		If oConn Is Nothing = True Then
			'An error was encountered trying to open the connection to the
			'database.  Return nothing to indicate the failure.
			Return (Nothing)
		End If


		'create command object and assign a procedure
		oCmd = Nothing
		Try
			oCmd = New OleDbCommand(procedureName, oConn)
			oCmd.CommandType = CommandType.StoredProcedure
			oCmd.CommandTimeout = mnCommandTimeout
		Catch ex As Exception
			Try
				oCmd.Dispose()
			Catch excdp As Exception
				' Logging here is not wrapped, so a failure inside LogError would replace the
				' exception being handled.
				LogError(excdp, procedureName)
				SetKHError(KHErrorCodes.CommandFailure, excdp.ToString & vbNewLine & excdp.Message)
			End Try

			'Something went wrong attempting to create the OleDbCommand object
			'Log the exception and rethrow it
			LogError(ex, procedureName)
			Throw (ex)
		End Try


		'Create the data adapter instance
		oDA = Nothing
		Try
			oDA = New OleDbDataAdapter
			'assign oCmd object to select command 
			oDA.SelectCommand = oCmd
		Catch ex As Exception
			'Something went wrong attempting to create the OleDbDataAdapter object
			'Log the exception and rethrow it
			LogError(ex, procedureName)
			SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
			'This monster here ensures that we are releasing the resources used by
			'the data adapter when we bail out here.
			Try
				oCmd.Dispose()
			Catch excdp As Exception
			End Try

			Try
				oDA.Dispose()
			Catch excdp As Exception
			End Try
			Throw (ex)
		End Try

		If oConn.State <> ConnectionState.Open Then
			oConn.Open()
		End If

		'Fill a data table and close the connection.
		Try

			' The transaction is committed only after Fill returns. The Using disposes it even
			' when the Catch disposes the connection first.
			Using oTx As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					' OLE DB refuses to run a command on a connection with a pending local
					' transaction unless the command carries that transaction. This assignment is
					' therefore required.
					oDA.SelectCommand.Transaction = oTx
					oDA.SelectCommand.CommandTimeout = 120
					oDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
					oDA.MissingMappingAction = MissingMappingAction.Passthrough
					oDS = New DataSet
					oDA.Fill(oDS)
					oTx.Commit()
				Catch ex As Exception
					'Log the exception and exit the procedure.
					SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
					Try
						' Rollback can itself fail once the connection is broken. It is wrapped so
						' the original exception still reaches the retry.
						oTx.Rollback()
					Catch
					End Try
					Try
						LogError(ex, procedureName)
					Catch
					End Try
					Try
						oDS.Dispose()
					Catch
					End Try
					oDS = Nothing
					Try
						oCmd.Dispose()
					Catch excdp As Exception
					End Try
					Try
						oDA.Dispose()
					Catch excdp As Exception
					End Try

					'close the connection at this point
					Try
						' Disposed regardless of bKeepConnectionOpen, because the retry obtains a
						' new connection.
						oConn.Dispose()
					Catch excdp As Exception
					End Try

					' The outer Catch receives this and performs the single reconnect and retry.
					Throw (ex)
				Finally
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If
						Catch

						End Try
					End If

					Try
						oCmd.Dispose()
					Catch

					End Try

					Try
						oDA.Dispose()
					Catch

					End Try

					If bKeepConnectionOpen = False Then
						Try
							oConn.Dispose()
						Catch

						End Try
					End If
				End Try
			End Using
			' Reached only after the Using has disposed the transaction. oDS holds every result
			' set the procedure returned, as separate tables.
			Return oDS
		Catch oex As Exception
			'In this case we've had a problem with the connection.  We're going to try
			're-establishing the connection.  If successful we'll re-execute the command.
			'If it is unsuccessful we exit this function and leave it unhandled.
			Try
				CloseConnection()
			Catch

			End Try

			'Attempt to re-establish the connection
			oConn = EvlavelConnection()
			'If it fails return Nothing indicating an error
			If oConn Is Nothing = True Then
				' Any error from the first attempt is discarded, and Nothing is returned instead.
				Return (Nothing)
			End If

			'create command object and assign a procedure
			oCmd = Nothing
			Try
				oCmd = New OleDbCommand(procedureName, oConn)
				oCmd.CommandType = CommandType.StoredProcedure
				oCmd.CommandTimeout = mnCommandTimeout
			Catch ex As Exception
				Try
					oCmd.Dispose()
				Catch excdp As Exception
					LogError(excdp, procedureName)
					SetKHError(KHErrorCodes.CommandFailure, excdp.ToString & vbNewLine & excdp.Message)
				End Try

				'Something went wrong attempting to create the OleDbCommand object
				'Log the exception and rethrow it
				LogError(ex, procedureName)
				Throw (ex)
			End Try

			'Create the data adapter instance
			oDA = Nothing
			Try
				oDA = New OleDbDataAdapter
				'assign oCmd object to select command 
				oDA.SelectCommand = oCmd
			Catch ex As Exception
				'Something went wrong attempting to create the OleDbDataAdapter object
				'Log the exception and rethrow it
				LogError(ex, procedureName)
				SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
				'This monster here ensures that we are releasing the resources used by
				'the data adapter when we bail out here.
				Try
					oCmd.Dispose()
				Catch excdp As Exception
				End Try

				Try
					oDA.Dispose()
				Catch excdp As Exception
				End Try
				Throw (ex)
			End Try

			If oConn.State <> ConnectionState.Open Then
				oConn.Open()
			End If

			Using oTx As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					oDA.SelectCommand.Transaction = oTx
					oDA.SelectCommand.CommandTimeout = 120
					oDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
					oDA.MissingMappingAction = MissingMappingAction.Passthrough
					oDS = New DataSet
					oDA.Fill(oDS)
					' This is the final attempt. A failure rolls back, logs and rethrows to the
					' caller with no further retry.
					oTx.Commit()
				Catch ex As Exception
					'Log the exception and exit the procedure.
					SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
					'Rollback the transaction.
					Try
						oTx.Rollback()
					Catch

					End Try

					'Log the error
					Try
						LogError(ex, procedureName)
					Catch

					End Try
					'Make sure the data set is disposed
					Try
						oDS.Dispose()
					Catch excdp As Exception
					End Try
					oDS = Nothing
					Try
						oCmd.Dispose()
					Catch excdp As Exception
					End Try

					Try
						oDA.Dispose()
					Catch excdp As Exception
					End Try

					'close the connection at this point
					Try
						oConn.Dispose()
					Catch excdp As Exception
					End Try

					Throw (ex)
				Finally
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If
						Catch

						End Try
					End If

					Try
						oCmd.Dispose()
					Catch

					End Try

					Try
						oDA.Dispose()
					Catch

					End Try

					If bKeepConnectionOpen = False Then
						Try
							oConn.Dispose()
						Catch

						End Try
					End If
				End Try
			End Using
			Return oDS
		End Try

	End Function

#End Region
End Class
