Imports System.Windows.Threading
Imports System.Windows.Input

''' <summary>
''' This will be used to keep track of whether the mouse is busy
''' </summary>
'''
Class BusyOrNot
    ''' <summary>
    ''' Single shared timer; WithEvents routes its Tick to HandleDT, and SetBusy replaces the timer
    ''' rather than reusing it.
    ''' </summary>
    Private Shared WithEvents moDT As DispatcherTimer = Nothing
    ''' <summary>
    ''' True from a successful timer start until the Tick handler clears it, so repeated SetBusy
    ''' calls do not stack timers.
    ''' </summary>
    Private Shared bBusy As Boolean
    ''' <summary>
    ''' When True, SetBusy does nothing and the Tick handler returns without restoring the cursor.
    ''' </summary>
    Public Shared StayBusy As Boolean = False

    ''' <summary>
    ''' Shows the wait cursor and arms a timer at ApplicationIdle priority, so its Tick waits until
    ''' the dispatcher has no higher-priority work and the cursor reverts only after the UI settles.
    ''' </summary>
    Public Shared Sub SetBusy()
        If StayBusy Then
            Exit Sub
        End If
        If bBusy Then
            Exit Sub
        End If
        ' Discards any leftover timer so only one can raise Tick.
        If Not moDT Is Nothing Then
            Try
                moDT.Stop()
            Catch
            End Try
            Try
                moDT.IsEnabled = False
            Catch
            End Try
            moDT = Nothing
        End If
        Try
            moDT = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        Catch
        End Try
        If Not moDT Is Nothing Then
            Try
                moDT.Interval = TimeSpan.FromMilliseconds(100.0)
            Catch
            End Try
            Try
                moDT.Start()
                ' Set only after Start succeeds, so a failed start lets the next call try again.
                bBusy = True
                Mouse.SetCursor(Cursors.Wait)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts once: the timer is stopped and dropped on its first Tick.
    ''' </summary>
    Private Shared Sub HandleDT(ByVal sender As Object, ByVal e As EventArgs) Handles moDT.Tick
        If Not moDT Is Nothing Then
            Try
                moDT.Stop()
            Catch
            End Try
            Try
                moDT.IsEnabled = False
            Catch
            End Try
            moDT = Nothing
        End If
        ' Leaves bBusy True, so later SetBusy calls return early.
        If StayBusy Then
            Exit Sub
        End If
        bBusy = False
        Try
            ' Background priority runs the cursor reset after normal-priority work already queued
            ' on the UI thread.
            Application.Current.Dispatcher.Invoke(New System.Action(AddressOf KillMouse), DispatcherPriority.Background)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Also clears OverrideCursor, which would otherwise take precedence over SetCursor.
    ''' </summary>
    Private Shared Sub KillMouse()
        Try
            Mouse.SetCursor(Cursors.Arrow)
        Catch
        End Try
        Try
            Mouse.OverrideCursor = Nothing
        Catch
        End Try
    End Sub
End Class
''' <summary>
''' Interaction logic for App.xaml
''' </summary>
Partial Public Class Application
    Inherits System.Windows.Application
    Public Shared mbDebugMode As Boolean = False
End Class
