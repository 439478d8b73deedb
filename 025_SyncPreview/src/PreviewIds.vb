Namespace SyncPreview

''' <summary> Calls to the preview's own delegates: marshal a parameterless job to the window's Dispatcher. </summary>
Public Delegate Sub VoidCallback()
Public Delegate Sub BrowseResultDelegate()

''' <summary> Message numbers read through SPI_Msg; each name carries its number. </summary>
Public Enum TextMsgs
    eMsg356 = 356
    eMsg1834 = 1834
    eMsg1835 = 1835
    eMsg1836 = 1836
    eMsg1837 = 1837
    eMsg1838 = 1838
    eMsg1839 = 1839
    eMsg1840 = 1840
    eMsg1841 = 1841
    eMsg1842 = 1842
    eMsg1843 = 1843
    eMsg2280 = 2280
    eMsg2282 = 2282
    eMsg2722 = 2722
    eMsg3567 = 3567
    eMsg5456 = 5456
    eMsg5457 = 5457
    eMsg5458 = 5458
End Enum

''' <summary> Message keys read through SPI_Msg by name (the resource keys are the names). </summary>
Friend NotInheritable Class SPIMessages
    Public Const MProWindowTitle As String = "MProWindowTitle"
    Public Const Ready As String = "Ready"
    Public Const BusyIndicatorMsg1 As String = "BusyIndicatorMsg1"
    Public Const BusyIndicatorMsg2 As String = "BusyIndicatorMsg2"
    Public Const PreviewWindowTitle As String = "PreviewWindowTitle"
    Public Const MPAboutDesc As String = "MPAboutDesc"
    Public Const About As String = "About"
End Class

''' <summary> Trace levels passed to MELRADEXEnter. </summary>
Public Enum SPILogIds
    EnterExit1 = LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit
End Enum

End Namespace
