Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServiceTests

    Private Class StartableService
        Inherits Service1
        Public Sub StartThenStop()
            OnStart(Nothing)
            OnStop()
        End Sub
    End Class

    <Fact>
    Public Sub StartAndStopAreLoggedBesideTheAssembly()
        Dim logFile = Path.Combine(Path.GetDirectoryName(GetType(Service1).Assembly.Location), "Log", "Event_Log_" & DateTime.Now.ToString("yyyyMMdd") & ".txt")
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        Call New StartableService().StartThenStop()
        Dim added = File.ReadAllText(logFile).Substring(before)
        Assert.Contains(" : Services Start", added)
        Assert.Contains(" : Services Stop", added)
    End Sub

    <Fact>
    Public Sub InstallerRegistersADataSyncUnderLocalSystem()
        Dim installers = New ProjectInstaller().Installers
        Assert.Equal(ServiceProcess.ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcess.ServiceProcessInstaller).Single().Account)
        Assert.Equal("ADataSync", installers.OfType(Of ServiceProcess.ServiceInstaller).Single().ServiceName)
    End Sub

End Class
