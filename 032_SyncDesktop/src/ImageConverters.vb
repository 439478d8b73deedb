' Holds one-way WPF value converters: one turns image bytes into a BitmapSource, two pick the
' scheduler status icon and tooltip text from a nullable Boolean, and one passes a Visual to
' WPFScreen.RenderToBitmap. Both scheduler converters read
' g_MainWindow.SureSyncUI.TestingSchedulerNames under a SyncLock on that collection, so writers
' must take the same lock for the reads to be consistent. Every Convert catches exceptions,
' reports them through g_WPFThemes.DebugNotify and returns its default, and every ConvertBack
' throws NotSupportedException.
Imports System
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports ElvaVo
Imports GalbeTec

Namespace SyncDesktop
''' <summary>
''' Decodes a Byte() of encoded image data with System.Drawing, then builds a WPF BitmapSource from
''' a GDI HBITMAP of that image. Input that is Nothing or not a byte array returns Nothing.
''' </summary>
Public Class BitmapToBitmapSource
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retValue As Object = Nothing
        Dim hBitmap As IntPtr = IntPtr.Zero
        Try
            If value Is Nothing Then
                Return retValue
            End If
            If TypeOf value Is Byte() Then
                Dim ImageData() As Byte = CType(value, Byte())
                ' The stream has to stay open while the decoded Image is in use, which the shared
                ' Using block ensures. The copy into a new Bitmap supplies the object that exports
                ' the HBITMAP.
                Using ms As New MemoryStream(ImageData), sourceImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms), bitmap As New System.Drawing.Bitmap(sourceImage)
                    hBitmap = bitmap.GetHbitmap
                    ' An empty source rectangle and default size options convert the whole bitmap
                    ' at its own size.
                    retValue = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
                End Using
            End If

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            ' Delete the GDI object when we are done with it (to prevent a mem leak)
            If hBitmap <> IntPtr.Zero Then
                WinAPIs.DeleteObject(hBitmap)
            End If
        End Try
        Return retValue

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Chooses one of three application resources for the scheduler indicator. True gives the running
''' icon. False gives the checking icon while any scheduler names are still under test, and the none
''' icon otherwise.
''' </summary>
Public Class SchedulerStatusIcon
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retValue As Object = Application.Current.Resources("SchedulerNoneIcon")
        Try
            ' A boxed nullable Boolean with a value boxes as a plain Boolean, so it passes this
            ' test. A nullable with no value arrives as Nothing and shows the none icon.
            If value Is Nothing OrElse Not TypeOf value Is Boolean? Then
                retValue = Application.Current.Resources("SchedulerNoneIcon")
            Else
                If CBool(value) Then
                    retValue = Application.Current.Resources("SchedulerRunningIcon")
                Else
                    ' The Count is read while holding a lock on the list itself, so it cannot
                    ' change partway through a concurrent add or remove that takes the same lock.
                    SyncLock g_MainWindow.SureSyncUI.TestingSchedulerNames
                        If g_MainWindow.SureSyncUI.TestingSchedulerNames.Count = 0 Then
                            retValue = Application.Current.Resources("SchedulerNoneIcon")
                        Else
                            retValue = Application.Current.Resources("SchedulerCheckingIcon")
                        End If
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
        Return retValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

Public Class SchedulerToolTip
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' This default text is kept for Nothing or non-Boolean input, and whenever an exception is
        ' raised before retValue is replaced.
        Dim retValue As Object = SPI_Msg(shortMessageIdsCommon.MSG5153) & SPI_Msg(shortMessageIdsCommon.MSG5154)
        Try
            Dim tooltipStr As String = ""
            If Not value Is Nothing AndAlso TypeOf value Is Boolean? Then
                SyncLock g_MainWindow.SureSyncUI.TestingSchedulerNames
                    ' While names are under test, True shows the running message and False a fixed
                    ' not-found message. In both cases a second line lists the tested names, so
                    ' names A and B end the text with "A, B". With no names, only the message pair
                    ' for that Boolean is shown.
                    If g_MainWindow.SureSyncUI.TestingSchedulerNames.Count > 0 Then
                        If CBool(value) Then
                            tooltipStr = SPI_Msg(shortMessageIdsCommon.MSG5157) & SPI_Msg(shortMessageIdsCommon.MSG5156)
                        Else
                            tooltipStr = "No active Scheduler Service found yet. "
                        End If
                        tooltipStr &= Environment.NewLine & "Testing status of Schedulers: " & String.Join(", ", g_MainWindow.SureSyncUI.TestingSchedulerNames.ToArray)
                    Else
                        If CBool(value) Then
                            tooltipStr = SPI_Msg(shortMessageIdsCommon.MSG5157) & SPI_Msg(shortMessageIdsCommon.MSG5156)
                        Else
                            tooltipStr = SPI_Msg(shortMessageIdsCommon.MSG5155) & SPI_Msg(shortMessageIdsCommon.MSG5156)
                        End If
                    End If
                End SyncLock
                retValue = tooltipStr
            End If
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
        Return retValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Passes the bound Visual to WPFScreen.RenderToBitmap with 96 and 96 as the last two arguments.
''' The size defaults to 32 by 32 and can be overridden through the converter parameter.
''' </summary>
Public Class ImageFromVisualConverter
    Implements IValueConverter

    ''' <summary>
    ''' Converts a WPF Visual object to a bitmap image
    ''' </summary>
    ''' <param name="value">The WPF Visual object</param>
    ''' <returns>Bitmap as an Image</returns>
    ''' <remarks></remarks>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim retValue As Object = Nothing
        Try
            ' A value that is not a Visual makes this cast throw, and the catch then returns
            ' Nothing.
            Dim visualImage As Visual = CType(value, Visual)
            Dim dimension As Integer() = {32, 32}
            If parameter IsNot Nothing Then
                ' The parameter must be an Int16 array, and a parameter of any other type throws
                ' and returns Nothing. Only a two-element array replaces the defaults, and element
                ' 1 is passed before element 0, so {48, 24} calls RenderToBitmap with 24 then 48.
                Dim parameterValues As Int16() = CType(parameter, Int16())
                If parameterValues.Length = 2 Then
                    dimension(0) = parameterValues(0)
                    dimension(1) = parameterValues(1)
                End If
            End If
            retValue = WPFScreen.RenderToBitmap(visualImage, dimension(1), dimension(0), 96, 96)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        End Try
        Return retValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
