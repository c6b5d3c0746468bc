Imports System.Net

Public Class Form1
    Private Sub Updater()
        Dim WC As New WebClient

        Try
            WC.Credentials = New NetworkCredential("FTP_USER_PLACEHOLDER", "FTP_PASSWORD_PLACEHOLDER")
            ' The download goes to the working directory under a fixed name. Any failure shows the
            ' message and leaves Updater, so Form1_Load then closes the app without touching the
            ' installed program.
            WC.DownloadFile(New Uri(My.Settings.UpdateUrl), "fsacars_update.exe")
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        'Wait for download to complete
        While WC.IsBusy
            Application.DoEvents()
        End While

        Label1.Text = "Stage 1"

        If My.Computer.FileSystem.FileExists("fsacars_update.exe") Then
            Label1.Text = "Stage 2"

            ' Running instances are ended by name so the old executable can be deleted and
            ' replaced.
            For Each PR As Process In Process.GetProcessesByName("fsACARS")
                PR.Kill()
            Next

            'Wait for 3 seconds
            Label1.Text = "Stage 3"
            Dim T1 As Date = Now

            ' Spins, adding a dot on each pass, until three whole seconds have passed since T1.
            ' Only after that does the delete run.
            Do
                If DateDiff(DateInterval.Second, T1, Now) >= 3 Then Exit Do
                Label1.Text += "."
            Loop

            If My.Computer.FileSystem.FileExists("fsACARS.exe") Then
                Label1.Text = "Stage 4"
                Try
                    My.Computer.FileSystem.DeleteFile("fsACARS.exe")
                Catch ex As Exception
                    MsgBox(ex.Message)
                    ' A failed delete ends this process at once, so the rename and the restart
                    ' below never run.
                    CloseMe()
                End Try
            End If

            Label1.Text = "Stage 5"
            Rename("fsacars_update.exe", "fsACARS.exe")

            Label1.Text = "Stage 6"
            Process.Start("fsACARS.exe")

            Label1.Text = "Stage 7"
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Updater()
        ' Runs after Updater returns, whether the update succeeded or not.
        CloseMe()
    End Sub

    Private Sub CloseMe()
        ' Kills every process named fsacarsUpdater and then this one, so the form never stays
        ' open.
        For Each PI As Process In Process.GetProcessesByName("fsacarsUpdater")
            PI.Kill()
        Next

        Process.GetCurrentProcess.Kill()
    End Sub

End Class
