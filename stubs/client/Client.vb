' Stand-in for the client program that the updater replaces and restarts:
' notes its start (its process id) in started.txt in its working folder, then runs until it is killed.
Module Client
    Sub Main()
        IO.File.WriteAllText("started.txt", CStr(Process.GetCurrentProcess.Id))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
