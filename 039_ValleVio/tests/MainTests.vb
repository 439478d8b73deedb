''' <summary>
''' ValleVio.Main as its clients run it: on a thread of its own, taking turns with the caller
''' through m_SignalForm and m_SignalWorkerThread, one m_MainFunc request a turn, until m_bExit.
''' </summary>
Public Class MainTests

	Private Shared Function Turn(Cmd As Global.ValleVio.ValleVio) As Boolean
		Return Cmd.m_SignalForm.WaitOne(TimeSpan.FromSeconds(20))
	End Function

	<Fact>
	Public Sub InstallRequestWithoutProductPathFailsOnTheWorkerAndExitEndsTheThread()
		Dim Cmd As New Global.ValleVio.ValleVio
		Cmd.m_MainFunc = Cmd.FuncInstallProduct
		Cmd.m_ProductPath = ""
		Cmd.m_ServerName = "srv"
		Dim Worker As New Thread(New ThreadStart(AddressOf Cmd.Main))
		Worker.IsBackground = True
		Worker.Start()

		' The first request runs before any wait and hands the turn back with its result.
		Assert.True(Turn(Cmd))
		Assert.False(Cmd.m_bResult)
		Assert.Equal("********** InstallProductOnServer invalid ProdPath value", Cmd.m_ErrMsg)

		' The worker then waits for the next turn; m_bExit set before it is woken ends the loop.
		Cmd.m_bExit = True
		Cmd.m_SignalWorkerThread.Set()
		Assert.True(Worker.Join(TimeSpan.FromSeconds(20)))
	End Sub

End Class
