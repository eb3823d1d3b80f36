Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests here append to and read the shared Log folder, so the assembly attribute above turns off
''' parallel runs; otherwise another test's log text could appear in a LogAdded result.
''' </summary>
Public Class ServiceTests

    ''' <summary>The folder of DataSync.exe, where the service writes its Log folder.</summary>
    Friend Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(Service1).Assembly.Location)

    ''' <summary>What the action appends to today's log file of that name.</summary>
    Friend Shared Function LogAdded(ByVal name As String, ByVal action As Action) As String
        Dim logFile = Path.Combine(Folder, "Log", name.Replace("yyyyMMdd", DateTime.Now.ToString("yyyyMMdd")))
        ' Only text past this length is returned. A file missing before counts as empty, and one
        ' still missing afterwards gives an empty string.
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        action()
        Return If(File.Exists(logFile), File.ReadAllText(logFile).Substring(before), "")
    End Function

    Private Class StartableService
        Inherits Service1
        ''' <summary>
        ''' Runs OnStart with no arguments and then OnStop, in that order, in this process.
        ''' </summary>
        Public Sub StartThenStop()
            OnStart(Nothing)
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub StartAndStopAreLoggedBesideTheAssembly()
        Dim added = LogAdded("Event_Log_yyyyMMdd.txt", Sub() Call New StartableService().StartThenStop())
        Assert.Contains(" : Services Start", added)
        Assert.Contains(" : Services Stop", added)
    End Sub

    <Fact>
    Public Sub InstallerRegistersADataSyncUnderLocalSystem()
        Dim installers = New ProjectInstaller().Installers
        ' Single throws unless there is exactly one installer of that type, so these lines also
        ' check the count.
        Assert.Equal(ServiceProcess.ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcess.ServiceProcessInstaller).Single().Account)
        Assert.Equal("ADataSync", installers.OfType(Of ServiceProcess.ServiceInstaller).Single().ServiceName)
    End Sub

End Class
