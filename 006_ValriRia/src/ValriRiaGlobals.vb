''' <summary>
''' Process-wide objects of the local configuration window: the window itself (set once it has
''' loaded), the local agent configuration it edits and the WPF theme it displays with.
''' </summary>
Module ValriRiaGlobals

    Friend g_MainWindow As MainWindow
    Friend g_clsValriRia As ValriRiaLib.ValriRia
    Friend g_WPFThemes As GalbeTec.WPFTheme

End Module
