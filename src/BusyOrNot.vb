' Shows the wait cursor until the UI thread goes idle. SetBusy sets the shared bBusy flag, shows
' the wait cursor and starts a 100 ms timer at ApplicationIdle priority. Its first Tick, which the
' dispatcher runs only after higher-priority work, discards the timer, clears the flag and
' restores the arrow cursor.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Friend Class BusyOrNot
	Private Shared bBusy As Boolean

	Public Shared Sub SetBusy()

		' Repeat calls while a timer is pending return here.
		If bBusy Then Exit Sub

		If moDT IsNot Nothing Then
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

		If moDT IsNot Nothing Then

			Try
				moDT.Interval = TimeSpan.FromMilliseconds(100)
			Catch
			End Try

			Try
				moDT.Start()
				bBusy = True
				Mouse.SetCursor(Cursors.Wait)
			Catch
			End Try

		End If

	End Sub

	Private Shared Sub HandleDT(sender As Object, e As EventArgs) Handles moDT.Tick

		If moDT IsNot Nothing Then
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

		bBusy = False

		Try
			If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
				Application.Current.Dispatcher.Invoke(Sub() RestoreCursor(), DispatcherPriority.Background)
			End If
		Catch
		End Try

	End Sub

	Private Shared Sub RestoreCursor()
		Try
			Mouse.SetCursor(Cursors.Arrow)
		Catch
		End Try

		Try
			Mouse.OverrideCursor = Nothing
		Catch
		End Try

	End Sub

	Private Shared WithEvents moDT As DispatcherTimer = Nothing

End Class
