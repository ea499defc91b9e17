Imports System.Data
Imports System.Data.OleDb
Imports CitrixFileshareTester.Globals

Public Class DBCode

    ' Fill dataset from SQL Statement; returns DataSet
    Public Shared Function FillDataSetFromSQLStatement(
        ByVal strSQL As String
    ) As DataSet
        ' Declare variables
        Dim DA As OleDbDataAdapter
        Dim Conn As OleDbConnection = Nothing
        Dim Tran As OleDbTransaction
        Dim DS As DataSet

        If Not ReConnect() Then
            Return Nothing
        End If

        ' First try to connect to database; if it doesn't work, error out of this 
        ' procedure (this doesn't work if there is no database)
        Try
            ' Open a connection to the database
            If IsConnected() Then
                Conn = oKHD.EvlavelConnection()
            End If
        Catch
            Try
                Disconnect()
            Catch

            End Try
            Return Nothing
        End Try
        ' Start a transaction. We don't need a transaction per se but this fill 
        ' function is usually used with a modification function
        Tran = Conn.BeginTransaction(IsolationLevel.ReadUncommitted)
        DA = Nothing
        DS = Nothing
        Try
            DA = New OleDbDataAdapter(strSQL, Conn)
            DS = New DataSet
        Catch ex As Exception
            ' If an error, dispose and error out of procedure
            Try
                ' Dispose of dataset object
                If DS IsNot Nothing Then
                    DS.Dispose()
                End If
            Catch
            End Try

            Try
                ' Dispose of data adapter object
                If DA IsNot Nothing Then
                    DA.Dispose()
                End If
            Catch
            End Try
            DA = Nothing
            DS = Nothing
            If Tran IsNot Nothing Then
                ' Rollback the transaction
                Try
                    Tran.Rollback()
                Catch
                End Try

                ' Dispose of the transaction object
                Try
                    Tran.Dispose()
                Catch
                End Try
                Tran = Nothing
            End If
            Return Nothing
        End Try
        If DA Is Nothing Then
            Try
                If DS IsNot Nothing Then
                    DS.Dispose()
                End If
            Catch ex As Exception
            End Try
            DS = Nothing
            If Tran IsNot Nothing Then
                ' Rollback the transaction
                Try
                    Tran.Rollback()
                Catch
                End Try

                ' Dispose of the transaction object
                Try
                    Tran.Dispose()
                Catch
                End Try
                Tran = Nothing
            End If
            Return Nothing
        End If
        Try
            ' Setup the data adapter select command
            DA.SelectCommand.Transaction = Tran
            DA.SelectCommand.CommandTimeout = 20
            DA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            DA.MissingMappingAction = MissingMappingAction.Passthrough

            ' Fill the dataset
            DA.Fill(DS)

            ' Commit transaction and dispose
            If Tran IsNot Nothing Then
                ' Save (commit) the changes
                Try
                    Tran.Commit()
                Catch
                End Try

                ' Dispose of the transaction object
                Try
                    Tran.Dispose()
                Catch
                End Try
                Tran = Nothing
            End If

            ' Dispose of data adapter object
            Try
                DA.Dispose()
            Catch
            End Try
            DA = Nothing
        Catch
            ' If an error, dispose and error out of procedure
            Try
                ' Dispose of dataset object
                If DS IsNot Nothing Then
                    DS.Dispose()
                End If
            Catch
            End Try

            Try
                ' Dispose of data adapter object
                If DA IsNot Nothing Then
                    DA.Dispose()
                End If
            Catch
            End Try
            DA = Nothing
            DS = Nothing
            If Tran IsNot Nothing Then
                ' Rollback the transaction
                Try
                    Tran.Rollback()
                Catch
                End Try

                ' Dispose of the transaction object
                Try
                    Tran.Dispose()
                Catch
                End Try
                Tran = Nothing
            End If
            Return Nothing
        Finally
        End Try

        ' Return dataset
        Return DS
    End Function

    ' Modify data based on SQL statement; returns true or false
    Public Shared Function ExecuteNonQueryFromSQLStatement(
        ByVal strSQL As String
    ) As Boolean
        ' Declare variables
        Dim cmd As OleDbCommand
        Dim Conn As OleDbConnection = Nothing
        Dim Tran As OleDbTransaction

        If Not ReConnect() Then
            Return False
        End If

        ' First try to connect to database; if it doesn't work, error out of this 
        ' procedure (this doesn't work if there is no database)
        Try
            ' Open a connection to the database
            If IsConnected() Then
                Conn = oKHD.EvlavelConnection
            End If
        Catch
            Try
                Disconnect()
            Catch
            End Try
            Return False
        End Try

        ' Start a transaction
        Tran = Conn.BeginTransaction
        cmd = Nothing
        Try
            ' Create a command object on the established connection
            cmd = New OleDbCommand(strSQL, Conn)
            cmd.CommandTimeout = 300

            ' Execute the SQL within the transaction
            cmd.Transaction = Tran
            cmd.ExecuteNonQuery()

            ' If we made it this far, commit all changes
            Tran.Commit()

            ' Dispose of the transaction object
            Try
                Tran.Dispose()
            Catch
            End Try

            ' Dispose of command object
            Try
                cmd.Dispose()
            Catch
            End Try
        Catch ex As Exception
            ' If an error, revert any and all changes
            Try
                cmd.Dispose()
            Catch
            End Try
            Try
                ' Rollback the transaction
                Tran.Rollback()
            Catch
            End Try

            ' Dispose of the transaction object
            Try
                Tran.Dispose()
            Catch
            End Try
            Return False
        Finally

        End Try

        ' If we made it this far, return successful
        Return True
    End Function

    ' Execute a scalar SQL statement; returns the value as an integer
    Public Shared Function ExecuteScalarFromSQLStatement(
        ByVal strSQL As String
    ) As Integer
        Dim iScalar As Integer = 0

        ' Declare variables
        Dim cmd As OleDbCommand
        Dim Conn As OleDbConnection = Nothing
        Dim Tran As OleDbTransaction

        If Not ReConnect() Then
            Return 0
        End If

        ' First try to connect to database; if it doesn't work, error out of this 
        ' procedure (this doesn't work if there is no database)
        Try
            ' Open a connection to the database
            If IsConnected() Then
                Conn = oKHD.EvlavelConnection()
            End If
        Catch
            Try
                Disconnect()
            Catch
            End Try
            Return 0
        End Try

        ' Start a transaction
        Tran = Conn.BeginTransaction
        cmd = Nothing
        Try
            ' Create a command object
            cmd = New OleDbCommand(strSQL, Conn)
            cmd.Transaction = Tran
            cmd.CommandTimeout = 300

            ' Execute the SQL
            iScalar = CInt(cmd.ExecuteScalar)

            ' If we made it this far, commit all changes
            Tran.Commit()

            ' Dispose of the transaction object
            Try
                Tran.Dispose()
            Catch
            End Try

            ' Dispose of command object
            Try
                cmd.Dispose()
            Catch
            End Try
        Catch ex As Exception
            ' If an error, revert any and all changes
            Try
                cmd.Dispose()
            Catch
            End Try
            Try
                ' Rollback the transaction
                Tran.Rollback()
            Catch
            End Try
            Try
                ' Dispose of the transaction object
                Tran.Dispose()
            Catch
            End Try
            Return 0
        Finally

        End Try

        ' Return count
        Return iScalar
    End Function

End Class
