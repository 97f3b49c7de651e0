' Stand-in for Windows' net.exe, the service control command, for the two calls the library makes:
' net STOP "<name>" and net START "<name>". No service runs here: the names of stopped services
' are kept in a text file in the temp folder, compared case-insensitively.
Module Net
    Function Main(ByVal args As String()) As Integer
        Dim strStateFile As String = Path.Combine(Path.GetTempPath(), "net-stopped-services.txt")
        Dim colStopped As New List(Of String)
        If File.Exists(strStateFile) Then
            colStopped.AddRange(File.ReadAllLines(strStateFile))
        End If
        Dim strName As String = args(1)
        Dim bStopped As Boolean = colStopped.Contains(strName, StringComparer.OrdinalIgnoreCase)

        If args(0).ToUpperInvariant() = "STOP" Then
            ' STOP takes a second before it reports, as net waits for the service to stop.
            Threading.Thread.Sleep(1000)
            If bStopped Then
                Console.Error.WriteLine("The service has not been started.")
                Return 2
            End If
            colStopped.Add(strName)
            File.WriteAllLines(strStateFile, colStopped)
            Console.WriteLine("The " & strName & " service was stopped successfully.")
        Else
            If Not bStopped Then
                Console.Error.WriteLine("The requested service has already been started.")
                Return 2
            End If
            colStopped.RemoveAll(Function(strStopped) strStopped.Equals(strName, StringComparison.OrdinalIgnoreCase))
            File.WriteAllLines(strStateFile, colStopped)
            Console.WriteLine("The " & strName & " service was started successfully.")
        End If
        Return 0
    End Function
End Module
