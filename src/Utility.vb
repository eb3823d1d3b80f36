' Appends timestamped text lines to daily log files in a Log folder beside the running executable,
' with one method for each kind of log: error, event, transaction and action. Each call opens its
' file, writes one entry and closes it, so separate calls accumulate in the same file and a new
' file begins when the local date changes. Every method catches any exception from its body, so a
' failed write is not passed back to the caller. Only the action log also echoes the line to the
' console.
Imports System.IO

Public Class Utility

    ''' <summary>
    ''' Writes to Log\Error_yyyyMMdd.Log and adds a blank line after each entry.
    ''' </summary>
    Public Shared Sub SaveErrorLogFile(ByVal strData As String, Optional ByVal ErrInfo As String = "")
        Try
            Dim objWriter As StreamWriter
            Dim logFilePath As String
            Dim filePath = My.Application.Info.DirectoryPath & "\Log"
            If Not System.IO.Directory.Exists(filePath) Then
                System.IO.Directory.CreateDirectory(filePath)
            End If

            ' The yyyyMMdd stamp from the local clock gives one file per calendar day.
            logFilePath = filePath & "\Error_" & DateTime.Now.ToString("yyyyMMdd") & ".Log"

            ' An existing file is opened for appending; otherwise the writer creates a new file.
            If System.IO.File.Exists(logFilePath) Then
                objWriter = New StreamWriter(logFilePath, True)
            Else
                objWriter = New StreamWriter(logFilePath, False)
            End If

            ' The "hh" format is a 12-hour clock, so "tt" adds AM or PM to tell morning from
            ' evening; the entry's date order is day/month/year, unlike the file name.
            objWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objWriter.WriteLine()
            objWriter.Close()
        Catch ex As Exception
            ' The message is only stored in the local parameter, so the failure goes no further
            ' than this method.
            ErrInfo = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Writes to Log\Event_Log_yyyyMMdd.txt, creating the Log folder if needed, without a blank
    ''' line between entries.
    ''' </summary>
    Public Shared Sub SaveEventLogFile(ByVal strData As String, Optional ByVal ErrInfo As String = "")
        Try
            Dim objWriter As StreamWriter
            Dim logFolder As String = My.Application.Info.DirectoryPath & "\Log"
            If Not System.IO.Directory.Exists(logFolder) Then
                System.IO.Directory.CreateDirectory(logFolder)
            End If
            Dim filePath As String = logFolder & "\Event_Log_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"

            If System.IO.File.Exists(filePath) Then
                objWriter = New StreamWriter(filePath, True)
            Else
                objWriter = New StreamWriter(filePath, False)
            End If

            objWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objWriter.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Writes to Log\Trans_yyyyMMdd.txt, but this method does not create the Log folder; if the
    ''' folder is missing, opening the writer throws and the entry is dropped in the Catch block.
    ''' </summary>
    Public Shared Sub SaveTransLogFile(ByVal strData As String, Optional ByVal ErrInfo As String = "")
        Try
            Dim objWriter As StreamWriter
            Dim filePath As String = My.Application.Info.DirectoryPath & "\Log\Trans_" & DateTime.Now.ToString("yyyyMMdd") & ".txt"

            If System.IO.File.Exists(filePath) Then
                objWriter = New StreamWriter(filePath, True)
            Else
                objWriter = New StreamWriter(filePath, False)
            End If

            objWriter.WriteLine(Format(Now, "dd/MM/yyyy") & "  " & Format(Now, "hh:mm:ss tt") & " : " & strData)
            objWriter.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
    End Sub
    Public Shared Sub SaveActionLogFile(ByVal strData As String, Optional ByVal ErrInfo As String = "")
        Try
            Dim objWriter As StreamWriter
            Dim logFilePath As String
            ' DirectoryPath is the folder of DataSync.exe, also under mono-service.
            Dim filePath As String = My.Application.Info.DirectoryPath & "\Log"

            If Not System.IO.Directory.Exists(filePath) Then
                System.IO.Directory.CreateDirectory(filePath)
            End If

            logFilePath = filePath & "\Action_" & DateTime.Now.ToString("yyyyMMdd") & ".Log"
            If System.IO.File.Exists(logFilePath) Then
                objWriter = New StreamWriter(logFilePath, True)
            Else
                objWriter = New StreamWriter(logFilePath, False)
            End If
            ' The same line goes to the console before the file, so it still appears on screen if
            ' the file write fails after this point.
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy") & "  " & DateTime.Now.ToString("hh:mm:ss tt") & " : " & strData)
            objWriter.WriteLine(DateTime.Now.ToString("dd/MM/yyyy") & "  " & DateTime.Now.ToString("hh:mm:ss tt") & " : " & strData)
            ' The blank line separates entries, as in the error log.
            objWriter.WriteLine()
            objWriter.Close()
        Catch ex As System.Exception
            ErrInfo = ex.Message
        End Try
    End Sub
End Class
