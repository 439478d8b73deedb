''' <summary>
''' The agent's start options (SPIComService.ProcessCommandLine, run by OnStart before any service
''' is built): which trace each service starts with, where the trace goes, and what is refused.
''' </summary>
<Collection("SPIComService")>
Public Class CommandLineTests
    Implements IDisposable

    Private ReadOnly m_Service As New SyncAgent.SPIComService
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "SyncAgentTests" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar

    Private Function ProcessCommandLine(CmdLine As String) As Boolean
        Return CBool(GetType(SyncAgent.SPIComService).GetMethod("ProcessCommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, {CmdLine}))
    End Function

    Private Function Field(Of T)(Name As String) As T
        Return CType(GetType(SyncAgent.SPIComService).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_Service), T)
    End Function

    Private Sub StopService()
        GetType(SyncAgent.SPIComService).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, Nothing)
    End Sub

    ''' <summary>The text of the trace files in the test folder, once the agent has stopped (the log is written asynchronously).</summary>
    Private Function LogText() As String
        StopService()
        Dim Text As New System.Text.StringBuilder
        For Each f In Directory.GetFiles(m_Folder)
            Using r As New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                Text.Append(r.ReadToEnd)
            End Using
        Next
        Return Text.ToString
    End Function

    <Fact>
    Public Sub TraceVerbsSetEachServiceAndTheDetailFlags()
        Assert.True(ProcessCommandLine("""SyncAgent.exe"" /TISW /TSS /TIJ /P" & m_Folder))

        Assert.Equal(RequestTrace.RequestTypes.TraceStartWrap, Field(Of RequestTrace.RequestTypes)("m_TraceIOServices"))
        Assert.Equal(RequestTrace.RequestTypes.TraceStart, Field(Of RequestTrace.RequestTypes)("m_TraceStatusServices"))
        Assert.Equal(RequestTrace.RequestTypes.None, Field(Of RequestTrace.RequestTypes)("m_TraceJrnlServices"))
        Assert.Equal(MELRADEXEnums.LogDetailLevels.FileServiceTrace, Field(Of MELRADEXEnums.LogDetailLevels)("m_TraceRequestFlags"))
        ' A service asked for a trace: the log goes on in the /P folder, with the command line.
        Assert.Contains("Command Line: ""SyncAgent.exe"" /TISW", LogText())
    End Sub

    <Fact>
    Public Sub RepeatedFolderAndUnknownOptionAreRefusedAndTheFirstFolderKept()
        Dim Other As String = Path.Combine(Path.GetTempPath(), "SyncAgentOther" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Assert.False(ProcessCommandLine("/P" & m_Folder & " /P" & Other & " /Q1 /TSS"))

        ' The options after the refused ones still count, and the trace goes to the first /P folder.
        Assert.Equal(RequestTrace.RequestTypes.TraceStart, Field(Of RequestTrace.RequestTypes)("m_TraceStatusServices"))
        Assert.Contains("Command Line: /P" & m_Folder, LogText())
        Assert.False(Directory.Exists(Other))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService()
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub
End Class
