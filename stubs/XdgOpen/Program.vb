' Stand-in for the desktop's default browser (xdg-open): records each address it is asked to open.
Imports System.IO
Imports System.Threading

''' <summary>
''' Appends each argument (an address or file) as one line to the file named by XDG_OPEN_LOG,
''' or to xdg-open.log in the temp folder when that is unset, and ends with 0 as xdg-open does
''' after handing the address on. With no argument it prints its usage and ends with 1.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: xdg-open { file | URL }")
            Return 1
        End If
        Dim pLog As String = Environment.GetEnvironmentVariable("XDG_OPEN_LOG")
        If String.IsNullOrEmpty(pLog) Then pLog = Path.Combine(Path.GetTempPath(), "xdg-open.log")

        ' Several of these may run at once: a lock file made with CreateNew lets one append at a
        ' time (one left behind by a killed run is taken over after 10 s).
        Dim pLock As String = pLog & ".lock"
        Dim pWait As Integer = 0
        Do
            Try
                File.Open(pLock, FileMode.CreateNew).Dispose()
                Exit Do
            Catch ex As IOException When pWait < 10000
                Thread.Sleep(10)
                pWait += 10
            Catch ex As IOException
                Exit Do
            End Try
        Loop
        Try
            File.AppendAllText(pLog, String.Join(vbLf, args) & vbLf)
        Finally
            File.Delete(pLock)
        End Try
        Return 0
    End Function
End Module
