Imports System.Threading
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class Service1

    Dim EventLog1 As EventLog
    Private WithEvents myTimer As New Timers.Timer
    Dim oTimer As Threading.Timer
    Dim _dtStartDate As DateTime

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            _isStart = True
            Utility.SaveEventLogFile("Services Start", "")
            _dtStartDate = DateTime.Now
            ' Interval is in milliseconds: 10000 gives a tick every ten seconds.
            myTimer.Interval = 10000
            myTimer.Enabled = True
            myTimer.Start()
        Catch ex As Exception
            ' The error is only logged; the service still reports as started.
            Utility.SaveEventLogFile("OnStart - " & ex.Message, "")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        _isStart = False
        myTimer.Enabled = False
        Utility.SaveEventLogFile("Services Stop", "")
    End Sub

End Class
