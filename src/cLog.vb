' Appends timestamped messages to a per-day log file in a fileLog folder beside the executable,
' creating the folder when needed, and deletes files there created before midnight seven days ago.
Option Strict Off
Option Explicit On
Imports System.IO

Public Class cLog
    Public Sub ScriviLog(ByVal MsgLog As String) 'continuo a scrivere come appendì
        Dim sFile As String = String.Empty
        Dim Writer As StreamWriter
        Dim sPath As String = Application.StartupPath
        If Not Directory.Exists(sPath & "\" & "fileLog") Then
            Directory.CreateDirectory(sPath & "\" & "fileLog")
        End If
        ' The name carries the date as day-month-year digits, so each day gets a new file and
        ' later calls that day append to it.
        sFile = sPath & "\" & "fileLog\" & "Log" & Format(Now, "ddMMyyyy") & ".log"
        Writer = File.AppendText(sFile)
        Writer.WriteLine(Now & " " & MsgLog)
        Writer.Close()
        Writer.Dispose()
        Writer = Nothing
    End Sub
    Public Sub New(Optional ByVal strMsg As String = "")
        ' An empty message constructs the object without writing anything.
        If strMsg.Length > 0 Then
            ScriviLog(strMsg)
        End If
    End Sub

    Public Sub Cancella()
        Dim diSourceDir As DirectoryInfo
        Dim dataLimite As Date = DateAdd(DateInterval.Day, -7, Today)
        ' The logs are written beside the executable, so they are deleted from there.
        Dim sPath As String = Application.StartupPath
        If Not Directory.Exists(sPath & "\" & "fileLog") Then
            Exit Sub
        Else
            diSourceDir = New DirectoryInfo(sPath & "\fileLog")
            For Each fi As FileInfo In diSourceDir.GetFiles()
                ' This checks every file in the folder, not only .log files.
                If fi.CreationTime < dataLimite Then
                    fi.Delete()
                End If
            Next fi
        End If
    End Sub
End Class
