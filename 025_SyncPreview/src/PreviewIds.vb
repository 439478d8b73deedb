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

''' <summary> Trace levels passed to MELRADEXEnter. </summary>
Public Enum SPILogIds
    EnterExit1 = LandaRia.MELRADEXBase.EnterExitTraceLevels.EnterExit
End Enum

End Namespace
