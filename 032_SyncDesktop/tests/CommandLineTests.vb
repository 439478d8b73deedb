Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports SyncPreview

' AppInit parses the program's switches (AppInitializeDesktop.ProcessCommandLine) before it opens
' the database: /D names the database (or alone turns on debug mode), /I its instance, /H its
' failover partner, /T trace detail, /P the trace folder, /Z the culture; a bad switch fails the start.
Public Class CommandLineTests

    Private Function Parse(ByVal CmdLine As String, ByRef Errors As String) As AppInitializeDesktop
        Dim Init As New AppInitializeDesktop
        Dim StartupError As New StringBuilder
        Assert.True(Init.ParseCommandLine(CmdLine, StartupError))
        Errors = StartupError.ToString
        Return Init
    End Function

    <Fact>
    Public Sub TheDatabaseSwitchesNameTheDatabaseThatIsOpened()
        Dim Errors As String = Nothing
        Dim Init = Parse("/DSalesSync /ISQL01\Main /HSQL02\Main", Errors)

        Assert.Equal("", Errors)
        Dim DbConfig = Init.CommandLineDbConfig()
        Assert.Equal("SalesSync", DbConfig.DatabaseName)
        Assert.Equal("SQL01\Main", DbConfig.SQLInstanceName)
        Assert.Equal("SQL02\Main", DbConfig.SQLFailoverPartner)
        Assert.NotEqual(Guid.Empty, DbConfig.DBConfigId)
    End Sub

    <Fact>
    Public Sub AnInstanceWithoutADatabaseOpensTheUsualDatabase()
        Dim Errors As String = Nothing
        Dim Init = Parse("/ISQL01 /HSQL02", Errors)

        Assert.Equal("", Errors)
        Assert.Null(Init.CommandLineDbConfig())
    End Sub

    <Fact>
    Public Sub DAloneTurnsOnDebugModeAndNamesNoDatabase()
        Dim Errors As String = Nothing
        SPICommonSource.cSPI.DebugMode = False
        Try
            Dim Init = Parse("/D", Errors)

            Assert.Equal("", Errors)
            Assert.True(SPICommonSource.cSPI.DebugMode)
            Assert.Null(Init.CommandLineDbConfig())
        Finally
            SPICommonSource.cSPI.DebugMode = False
        End Try
    End Sub

    <Fact>
    Public Sub ASwitchGivenTwiceIsReportedAndTheFirstValueKept()
        Dim Errors As String = Nothing
        Dim Init = Parse("/Dfirst /Dsecond /Ione /Itwo", Errors)

        Assert.NotEqual("", Errors)
        Assert.Equal("first", Init.CommandLineDbConfig().DatabaseName)
        Assert.Equal("one", Init.CommandLineDbConfig().SQLInstanceName)
    End Sub

    <Fact>
    Public Sub AnUnknownSwitchOrTraceArgumentFailsTheStart()
        Dim Errors As String = Nothing
        Parse("/Q", Errors)
        Assert.NotEqual("", Errors)

        Parse("/TX", Errors)
        Assert.NotEqual("", Errors)
    End Sub

    <Fact>
    Public Sub HelpStopsTheParseBeforeTheSwitchesAfterIt()
        Dim Init As New AppInitializeDesktop
        Dim StartupError As New StringBuilder

        Assert.False(Init.ParseCommandLine("/? /Dlater", StartupError))
        Assert.NotEqual(0, StartupError.Length)
        Assert.Null(Init.CommandLineDbConfig())
    End Sub

    <Fact>
    Public Sub TraceDetailAndTraceFolderGoToTheLog()
        Dim Errors As String = Nothing
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SyncDesktopTests")
        Dim Level As Integer = SPICommonSource.cSPI.cMELRADEXLog.DetailLevel
        Try
            Parse("/TTB /P" & Folder, Errors)

            Assert.Equal("", Errors)
            Assert.Equal(LandaRia.MELRADEXBase.EnterExitTraceLevels.Brief + LandaRia.MELRADEXBase.EnterExitTraceLevels.Inputs, SPICommonSource.cSPI.cMELRADEXLog.DetailLevel)
            Assert.StartsWith(Folder, SPICommonSource.cSPI.cMELRADEXLog.LogFolder)
        Finally
            SPICommonSource.cSPI.cMELRADEXLog.DetailLevel = Level
        End Try
    End Sub

    <Fact>
    Public Sub TheCultureSwitchSetsTheUICultureAndRejectsAnUnknownOne()
        Dim Errors As String = Nothing
        Dim Before As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Parse("/Zfr-FR", Errors)
            Assert.Equal("", Errors)
            Assert.Equal("fr-FR", Thread.CurrentThread.CurrentUICulture.Name)

            Parse("/Zqq-NOT-A-CULTURE-1234", Errors)
            Assert.NotEqual("", Errors)
            Assert.Equal("fr-FR", Thread.CurrentThread.CurrentUICulture.Name)
        Finally
            Thread.CurrentThread.CurrentUICulture = Before
        End Try
    End Sub

End Class
