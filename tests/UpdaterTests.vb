Imports System.IO
Imports Xunit

' Runs the built updater under mono in a fresh client folder, as the program really runs, against
' stubs/ftp-server on 127.0.0.1:2121; the tests stand in one class, so that they take that port in turn.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' Folder of the test build, holding the built updater, its config and the new client build
    ''' that the server may offer.
    ''' </summary>
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly NewBuild As String = Path.Combine(Bin, "client.exe")
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own fresh client folder and
    ''' server root.
    ''' </summary>
    Private ReadOnly Client As String = NewFolder()
    Private ReadOnly Root As String = NewFolder()
    Private ReadOnly ClientExe As String = Path.Combine(Client, "fsACARS.exe")
    Private Server, Old, Updater As Process

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Private Shared Function Start(file As String, args As String, dir As String) As Process
        Return Process.Start(New ProcessStartInfo(file, args) With {.WorkingDirectory = dir, .UseShellExecute = False})
    End Function

    ' The server holds the new build only when served; the old client is a native program under the client's exe name,
    ' which, when locked, can't be deleted.
    Private Sub RunUpdater(served As Boolean, Optional locked As Boolean = False)
        If served Then File.Copy(NewBuild, Path.Combine(Root, "fsACARS.exe"))
        Server = Start(Path.Combine(Bin, "../../../../stubs/ftp-server"), Root, Root)
        File.Copy(Path.Combine(Bin, "fsacarsUpdater.exe"), Path.Combine(Client, "fsacarsUpdater.exe"))
        ' The copied config points the updater at the local server on port 2121 in place of its
        ' usual address.
        File.WriteAllText(Path.Combine(Client, "fsacarsUpdater.exe.config"),
            File.ReadAllText(Path.Combine(Bin, "fsacarsUpdater.exe.config")).Replace("ftp://downloads.example/", "ftp://127.0.0.1:2121/"))
        File.Copy("/bin/sleep", ClientExe)
        ' An immutable file can't be deleted or replaced, so the updater's removal of the old exe
        ' fails.
        If locked Then Start("chattr", "+i fsACARS.exe", Client).WaitForExit()
        Old = Start(ClientExe, "600", Client)
        ' The updater only starts once the server accepts connections; after about 10 seconds (100
        ' tries, 100 ms apart) it starts anyway.
        For i = 1 To 100
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", 2121)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Updater = Start("mono", "fsacarsUpdater.exe", Client)
    End Sub

    <Fact>
    Public Sub UpdateReplacesAndRestartsTheClient()
        RunUpdater(True)
        Assert.True(Updater.WaitForExit(60000))
        ' The old client must be gone within 5 seconds of the updater ending.
        Assert.True(Old.WaitForExit(5000))
        Assert.Equal(File.ReadAllBytes(NewBuild), File.ReadAllBytes(ClientExe))
        Assert.False(File.Exists(Path.Combine(Client, "fsacars_update.exe")))
        Dim note = Path.Combine(Client, "started.txt")
        ' The restarted client writes its process id to this file; it gets up to about 10 seconds.
        For i = 1 To 100
            If File.Exists(note) AndAlso File.ReadAllText(note) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Dispose never sees the restarted client, so it is killed here.
        Process.GetProcessById(CInt(File.ReadAllText(note))).Kill()
    End Sub

    <Fact>
    Public Sub FailedDownloadLeavesTheClientAlone()
        RunUpdater(False)
        Assert.False(Updater.WaitForExit(10000))
        Assert.False(Old.HasExited)
        ' Only the updater, its config and the old exe remain, so nothing downloaded is left
        ' behind.
        Assert.Equal(3, Directory.GetFiles(Client).Length)
        Assert.Equal(File.ReadAllBytes("/bin/sleep"), File.ReadAllBytes(ClientExe))
    End Sub

    <Fact>
    Public Sub FailedDeleteIsReported()
        RunUpdater(True, True)
        Assert.False(Updater.WaitForExit(10000))
        Assert.True(Old.HasExited)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {Server, Old, Updater}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Next
        ' The immutable flag is cleared first, otherwise Directory.Delete fails on the locked exe.
        Start("chattr", "-i fsACARS.exe", Client).WaitForExit()
        Directory.Delete(Client, True)
        Directory.Delete(Root, True)
    End Sub
End Class
