' Wraps a single Ionic.Zlib ZlibCodec so callers can compress or decompress a stream in
' caller-supplied byte buffers, one chunk at a time. The expected order is New, then Initialize
' with the mode, then SetInputBuffer and SetOutputBuffer, then repeated DeflateBuffer or
' InflateBuffer calls, refilling input or replacing output between calls as the ByRef flags
' report. The codec's NextIn/NextOut positions and AvailableBytes counts carry state from one call
' to the next, and the two running totals accumulate across calls until Initialize resets them.
' Every public method brackets its work with cSPI.MELRADEXEnter and MELRADEXExit and routes
' failures through SPI_AssertErrAttach.
Imports LandaRia
Imports Ionic.Zlib

Public Class MELRADEXCompress
    Implements IDisposable

    ''' <summary>
    ''' Prefix joined to each method's ProcName for the enter/exit trace calls.
    ''' </summary>
    Private Const ModuleName As String = "MELRADEXCompress"

    ''' <summary>
    ''' The one codec per instance; Initialize decides whether it deflates or inflates. Dispose sets
    ''' it to Nothing, so any method called after Dispose fails on a null reference.
    ''' </summary>
    Dim m_Codec As ZlibCodec = Nothing
    ''' <summary>
    ''' Input bytes consumed and output bytes produced since the last Initialize, summed from the
    ''' per-call deltas in DeflateBuffer and InflateBuffer.
    ''' </summary>
    Dim m_TotalBytesIn As Long
    Dim m_TotalBytesOut As Long

    Public Sub New()
        MyBase.New()
        ' The codec exists from construction, but it cannot process data until Initialize has run.
        m_Codec = New ZlibCodec
    End Sub

    Public ReadOnly Property InputBufferOffset() As Integer
        Get
            ' Position in the current input array where the codec will read next. After a call
            ' that left input unconsumed, a caller can pass this back to SetInputBuffer to resume.
            Return (m_Codec.NextIn)
        End Get
    End Property

    Public Sub Initialize(ByVal ZlibMode As CompressionMode)
        Const ProcName As String = ModuleName & ".Initialize"
        Dim AssertLocalMethodHandle As Integer
        Try
            AssertLocalMethodHandle = cSPI.MELRADEXEnter(ProcName, MELRADEXBase.EnterExitTraceLevels.Standard)

            ' Any mode other than Compress selects inflate.
            If (ZlibMode = CompressionMode.Compress) Then
                m_Codec.InitializeDeflate()
            Else
                m_Codec.InitializeInflate()
            End If

            ' Totals restart here, so reusing the instance for a new stream requires calling
            ' Initialize again.
            m_TotalBytesIn = 0
            m_TotalBytesOut = 0

        Catch MELRADEXEx As Exception
            ' The exception is passed to SPI_AssertErrAttach and then rethrown with a bare Throw,
            ' which keeps the original stack trace. The Finally block still calls MELRADEXExit.
            SPI_AssertErrAttach(MELRADEXEx, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(AssertLocalMethodHandle)
        End Try
    End Sub

    Public Sub SetInputBuffer(ByVal InputBuffer() As Byte, ByVal InputBufferOffset As Integer, ByVal BytesInBuffer As Integer)
        Const ProcName As String = ModuleName & ".SetInputBuffer"
        Dim AssertLocalMethodHandle As Integer
        Try
            AssertLocalMethodHandle = cSPI.MELRADEXEnter(ProcName, MELRADEXBase.EnterExitTraceLevels.Standard)

            ' The codec reads directly from the caller's array, so its contents must stay
            ' unchanged until AvailableBytesIn reaches zero.
            m_Codec.InputBuffer = InputBuffer
            m_Codec.NextIn = InputBufferOffset
            m_Codec.AvailableBytesIn = BytesInBuffer

        Catch MELRADEXEx As Exception
            SPI_AssertErrAttach(MELRADEXEx, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(AssertLocalMethodHandle)
        End Try
    End Sub

    ''' <summary>
    ''' All space from the offset to the end of the array is offered to the codec. For example, a
    ''' 4,096-byte array at offset 100 gives AvailableBytesOut = 3,996. A null array throws on the
    ''' Length access.
    ''' </summary>
    Public Sub SetOutputBuffer(ByVal OutputBuffer() As Byte, ByVal OutputBufferOffset As Integer)
        Const ProcName As String = ModuleName & ".SetOutputBuffer"
        Dim AssertLocalMethodHandle As Integer
        Try
            AssertLocalMethodHandle = cSPI.MELRADEXEnter(ProcName, MELRADEXBase.EnterExitTraceLevels.Standard)

            m_Codec.OutputBuffer = OutputBuffer
            m_Codec.NextOut = OutputBufferOffset
            m_Codec.AvailableBytesOut = OutputBuffer.Length - OutputBufferOffset

        Catch MELRADEXEx As Exception
            SPI_AssertErrAttach(MELRADEXEx, "", "")
            Throw
        Finally
            cSPI.MELRADEXExit(AssertLocalMethodHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Runs Deflate until either the input or the output space is exhausted. The function's return
    ''' value, set in the Finally block, is the number of input bytes consumed by this call.
    ''' OutputDataLength is the absolute end position of data in the output array, not just the
    ''' bytes added by this call.
    ''' </summary>
    Public Function DeflateBuffer(ByVal FinishDeflate As Boolean, ByRef InputBufferComplete As Boolean,
                                  ByRef OutputDataLength As Integer, ByRef OutputBufferFull As Boolean) As Long
        Const ProcName As String = ModuleName & ".DeflateBuffer"
        Dim AssertLocalMethodHandle As Integer
        Dim InpDtaLen As Integer = 0
        Dim OutDtaLen As Integer = 0
        Try
            AssertLocalMethodHandle = cSPI.MELRADEXEnter(ProcName, MELRADEXBase.EnterExitTraceLevels.Standard)

            Dim FlushMode As FlushType = FlushType.None
            ' Finish makes the codec flush all pending data and write the stream trailer. None
            ' lets it hold data back for better compression.
            If (FinishDeflate) Then FlushMode = FlushType.Finish
            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Entry NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishDeflate={4}",
                                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishDeflate), True, True)
            End If
            ' Starting positions are captured so the bytes consumed and produced by this call can
            ' be computed after the loop.
            Dim BufInIdx As Integer = m_Codec.NextIn
            Dim BufOutIdx As Integer = m_Codec.NextOut

            ' Each pass may process only part of the data, so the loop repeats until there is no
            ' input left or no output room left.
            Do
                Dim Status As Integer = m_Codec.Deflate(FlushMode)
                ' Only Z_OK and Z_STREAM_END count as success. Any other return code becomes an
                ' exception and leaves the totals unchanged.
                If (Status <> ZlibConstants.Z_OK AndAlso Status <> ZlibConstants.Z_STREAM_END) Then
                    Throw New Exception(String.Format("Error deflating buffer. Rc={0}", Status))
                End If
            Loop While (m_Codec.AvailableBytesIn <> 0 AndAlso
                        m_Codec.AvailableBytesOut <> 0)

            InputBufferComplete = m_Codec.AvailableBytesIn = 0
            'Output buffer has nothing after these NextIn and NextOut values
            OutputDataLength = m_Codec.NextOut
            'returned informational value
            OutputBufferFull = m_Codec.AvailableBytesOut = 0
            ' Example: NextIn goes from 0 to 1,000 and NextOut from 100 to 400. The deltas are
            ' then 1,000 in and 300 out, and OutputDataLength reports 400.
            InpDtaLen = (m_Codec.NextIn - BufInIdx)
            OutDtaLen = (m_Codec.NextOut - BufOutIdx)
            m_TotalBytesIn += InpDtaLen
            m_TotalBytesOut += OutDtaLen

            ' When finishing, a full output buffer may still hold back compressed bytes.
            ' InputBufferComplete is therefore forced to False so the caller makes another Finish
            ' call with fresh output space.
            If (FinishDeflate) Then
                If (InputBufferComplete) Then
                    If (OutputBufferFull) Then
                        InputBufferComplete = False
                    End If
                End If
                ' EndDeflate runs only when all input is consumed and output room remains, which
                ' means the final flush fit.
                If (m_Codec.AvailableBytesIn = 0 AndAlso
                    m_Codec.AvailableBytesOut <> 0) Then
                    m_Codec.EndDeflate()
                End If
            End If

            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Exit NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}" + Environment.NewLine +
                                                       "FinishDeflate={4}, BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}",
                                                      m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishDeflate,
                                                      InpDtaLen, OutDtaLen, m_TotalBytesIn, m_TotalBytesOut), True, True)
            End If

        Catch CaughtEx As Exception
            ' Codec positions and the partial counts are logged before the exception is rethrown.
            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1}, NextOut={2}, AvailableOut={3}" + Environment.NewLine +
                                                       ", FinishDeflate={4}, BytesInProcessed={5}, BytesOutReturned={6}, TotalInput={7}, TotalOutput={8}",
                                                       m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishDeflate,
                                                       InpDtaLen, OutDtaLen, m_TotalBytesIn, m_TotalBytesOut), True, True)
            End If
            SPI_AssertErrAttach(CaughtEx, "", "")
            Throw
        Finally
            'for bytes processed info only
            DeflateBuffer = InpDtaLen
            cSPI.MELRADEXExit(AssertLocalMethodHandle)
        End Try
    End Function

    ''' <summary>
    ''' Unlike DeflateBuffer, failures are returned through MELRADEXEx instead of being thrown.
    ''' MELRADEXEx is assigned only on failure, so on success it keeps the value the caller passed
    ''' in. On failure the other ByRef outputs and the totals are left unchanged.
    ''' </summary>
    Public Sub InflateBuffer(ByVal FinishInflate As Boolean, ByRef InputBufferComplete As Boolean,
                              ByRef OutputDataLength As Integer, ByRef OutputBufferFull As Boolean,
                              ByRef MELRADEXEx As MELRADEXException)
        Const ProcName As String = ModuleName & ".InflateBuffer"
        Dim AssertLocalMethodHandle As Integer
        Dim InpDtaLen As Integer = 0
        Dim OutDtaLen As Integer
        Try
            AssertLocalMethodHandle = cSPI.MELRADEXEnter(ProcName, MELRADEXBase.EnterExitTraceLevels.Standard)

            Dim FlushMode As FlushType = FlushType.None
            If (FinishInflate) Then FlushMode = FlushType.Finish
            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Entry: NextIn={0:n0}, AvailableBytesIn={1:n0}, NextOut={2:n0}, AvailableBytesOut={3:n0}, FinishInflate={4}",
                                                      m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishInflate), True, True)
            End If
            ' As in DeflateBuffer, these starting positions are used to compute this call's input
            ' and output deltas.
            Dim BufInIdx As Integer = m_Codec.NextIn
            Dim BufOutIdx As Integer = m_Codec.NextOut
            Dim Status As Integer

            ' Besides running out of input or output space, the loop also stops as soon as the
            ' codec reports the end of the compressed stream.
            Do
                ' Codec exceptions are converted here so the loop exits with MELRADEXEx set.
                ' Status in the message is the previous iteration's value, or 0 on the first pass.
                Try
                    Status = m_Codec.Inflate(FlushMode)
                Catch Ex As Exception
                    SPI_AssertErrAttach(Ex, "", "")
                    If (cSPI.cMELRADEXLog.LogIsActive) Then
                        cSPI.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishInflate={4}" + Environment.NewLine +
                                                                "BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}, CodecTotalIn={9:n0}, CodecTotalOut={10:n0}",
                                                                m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishInflate,
                                                                InpDtaLen, OutDtaLen, m_TotalBytesIn, m_TotalBytesOut, m_Codec.TotalBytesIn, m_Codec.TotalBytesOut), True, True)
                    End If
                    MELRADEXEx = New MELRADEXException(cSPI, Ex, 0, String.Format("Error compressing buffer.,  Rc={0}", Status),
                                             MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Compression, "")
                    ' Exit Sub still runs the Finally block, but skips the flag and total updates,
                    ' so those keep their earlier values.
                    Exit Sub
                End Try
                ' A non-exception failure code is also reported through MELRADEXEx rather than
                ' thrown.
                If (Status <> ZlibConstants.Z_OK AndAlso Status <> ZlibConstants.Z_STREAM_END) Then
                    MELRADEXEx = New MELRADEXException(cSPI, Nothing, 0, String.Format("Error compressing buffer.,  Rc={0}", Status),
                                             MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Compression, "")
                    Exit Sub
                End If
            Loop While (m_Codec.AvailableBytesIn <> 0 AndAlso
                        m_Codec.AvailableBytesOut <> 0 AndAlso
                        Status <> ZlibConstants.Z_STREAM_END)

            ' Reaching Z_STREAM_END counts as complete even if input bytes remain after the end of
            ' the stream.
            InputBufferComplete = m_Codec.AvailableBytesIn = 0 OrElse Status = ZlibConstants.Z_STREAM_END
            'Output buffer has nothing after these NextIn and NextOut values
            OutputDataLength = m_Codec.NextOut
            'returned informational value
            OutputBufferFull = m_Codec.AvailableBytesOut = 0
            ' These deltas feed the running totals. InpDtaLen stays 0 if an earlier failure
            ' returned before this point.
            InpDtaLen = (m_Codec.NextIn - BufInIdx)
            OutDtaLen = (m_Codec.NextOut - BufOutIdx)
            m_TotalBytesIn += InpDtaLen
            m_TotalBytesOut += OutDtaLen

            ' On a finishing call, a full output buffer again forces InputBufferComplete to False
            ' so the caller drains the remaining data.
            If (FinishInflate) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("InputBufferComplete={0}, OutputBufferFull={1}", InputBufferComplete, OutputBufferFull), True, True)
                If (InputBufferComplete) Then
                    If (OutputBufferFull) Then InputBufferComplete = False
                End If

                ' The inflater is ended only when input is complete and output space remained.
                ' OutputBufferFull is then reported as True even though room was left.
                If (InputBufferComplete AndAlso
                    Not OutputBufferFull) Then
                    cSPI.cMELRADEXLog.InsertMsg("Terminating Inflate", True, True)
                    OutputBufferFull = True
                    m_Codec.EndInflate()
                End If
            End If
            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Exit NextIn={0:n0}, AvailableIn={1:n0}, NextOut={2:n0}, AvailableOut={3:n0}, FinishInflate={4:n0}" + Environment.NewLine +
                                                         "BytesInProcessed={5:n0}, BytesOutReturned={6:n0}, TotalInput={7:n0}, TotalOutput={8:n0}",
                                                        m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishInflate,
                                                        InpDtaLen, OutDtaLen, m_TotalBytesIn, m_TotalBytesOut), True, True)
            End If

        Catch CaughtEx As Exception
            'Don't let this be caught and retried by other code which might be on the stack
            If (cSPI.cMELRADEXLog.LogIsActive) Then
                cSPI.cMELRADEXLog.InsertMsg(String.Format("Exception caught: NextIn={0}, AvailableIn={1}, NextOut={2}, AvailableOut={3}, FinishInflate={4}" + Environment.NewLine +
                                                         ", BytesInProcessed={5}, BytesOutReturned={6}, TotalInput={7}, TotalOutput={8}, CodecTotalIn={9}, CodecTotalOut={10}",
                                                    m_Codec.NextIn, m_Codec.AvailableBytesIn, m_Codec.NextOut, m_Codec.AvailableBytesOut, FinishInflate,
                                                    InpDtaLen, OutDtaLen, m_TotalBytesIn, m_TotalBytesOut, m_Codec.TotalBytesIn, m_Codec.TotalBytesOut), True, True)
            End If

            SPI_AssertErrAttach(CaughtEx, "", "")
            ' Any other exception in this method is returned as a MELRADEXException wrapping it,
            ' not rethrown.
            MELRADEXEx = New MELRADEXException(cSPI, CaughtEx, 0, "Exception caught",
                                     MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.Compression, "")
        Finally
            cSPI.MELRADEXExit(AssertLocalMethodHandle)
        End Try
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean

    ''' <summary>
    ''' Managed cleanup runs only on the first call with disposing True. Releasing the buffer
    ''' references and the codec leaves this instance unusable afterward.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If (m_Codec IsNot Nothing) Then
                    m_Codec.InputBuffer = Nothing
                    m_Codec.OutputBuffer = Nothing
                    m_Codec = Nothing
                End If
            End If
        End If
        ' Set outside the disposing check, so a call with disposing False also marks the instance
        ' disposed.
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' The class has no finalizer of its own, so this call only affects finalizers declared by
        ' derived types.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
