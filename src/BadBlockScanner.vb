' Scans a device for bad blocks on a background thread and keeps a 100000-cell map of the device,
' plus a status line, up to date as the scan goes. Start sets the range to the whole device, marks
' every cell NotReady and launches the worker. The worker writes chunks of up to 512 blocks and
' colours the cells for each chunk. Stop aborts the worker, and WaitForStop polls until it has
' ended and then clears the thread so Start can run again.
Imports System.Threading

Friend Module BadBlockScanner

    Friend _statusText As String
    Friend _device As DeviceBase = Nothing
    Friend _firstBlock As Long = 0
    Friend _lastBlock As Long = 0
    Friend _writePattern As Boolean = False
    Friend Enum CellState As Byte
        Unknown = 0
        Ready = 1
        NotReady = 2
        BadBlock = 3
        [Current] = 4
    End Enum
    ''' <summary>
    ''' Each cell covers TotalBlocks/100000 blocks, so on large devices one cell stands for many
    ''' blocks.
    ''' </summary>
    Friend _cells(99999) As CellState

    Dim SourceCheckThread As Thread = Nothing
    ''' <summary>
    ''' Reused write buffer; it is only re-sized when the chunk length changes, which happens at
    ''' most on the last chunk.
    ''' </summary>
    Dim ZeroData(0) As Byte
    ''' <summary>
    ''' One zeroed 512-byte block, used to retry blocks one at a time after a chunk write fails.
    ''' </summary>
    Dim TestData(511) As Byte
    Dim RepairsPattern() As Byte = {Asc("F"), Asc("R"), Asc("E"), Asc("E"), Asc("R"), Asc("A"), Asc("I"), Asc("D"), Asc("R"), Asc("E"), Asc("C"), Asc("O"), Asc("V"), Asc("E"), Asc("R"), Asc("Y")}
    Private Sub SourceCheckBackgroundThread()
        Try
            Dim BlocksPerChunk As Long

            Dim BaseBlock As Long = _firstBlock
            Dim BlocksRemaining As Long = _lastBlock - _firstBlock + 1
            Dim BadBlockCount As Long = 0

            Do While BlocksRemaining > 0

                ' For example, 1300 blocks are written as chunks of 512, 512 and 276.
                BlocksPerChunk = Math.Min(BlocksRemaining, 512)

                Dim BufferSize As Long = BlocksPerChunk * 512
                If UBound(ZeroData) <> BufferSize - 1 Then
                    ReDim ZeroData(BufferSize - 1)
                    System.Array.Clear(ZeroData, 0, ZeroData.Length)
                End If

                If _writePattern Then
                    ' Each 512-byte block gets the 16-byte marker at offset 0, its 8-byte block
                    ' number right after it, and a single-bit byte chosen via Randomizer at each
                    ' offset from 64 to 112.
                    For BlockNum As Long = 0 To BlocksPerChunk - 1
                        Dim BufferPosition As Integer = CInt(BlockNum * 512)
                        System.Array.Copy(RepairsPattern, 0, ZeroData, BufferPosition, RepairsPattern.Length)

                        Dim NumberBytes() As Byte = BitConverter.GetBytes(BaseBlock + BlockNum)
                        System.Array.Copy(NumberBytes, 0, ZeroData, BufferPosition + RepairsPattern.Length, NumberBytes.Length)

                        For i As Integer = 64 To 112
                            ZeroData(BufferPosition + i) = CByte(Math.Pow(2, Randomizer.Next(8)))
                        Next
                    Next
                End If

                ' For 1,000,000 blocks and BaseBlock 512, this gives cells 51 to 102; the previous
                ' chunk ended at cell 51, so neighbouring chunks share their edge cell.
                Dim BottomCell As Long = CLng(Math.Min(Math.Floor(BaseBlock / CType(_device, IDevice).TotalBlocks() * _cells.Length), _cells.Length - 1))
                Dim TopCell As Long = CLng(Math.Floor((BaseBlock + BlocksPerChunk) / CType(_device, IDevice).TotalBlocks() * _cells.Length))
                BottomCell = Math.Max(BottomCell, 0L)
                TopCell = Math.Min(TopCell, CLng(UBound(_cells)))

                ' The shared edge cell's old state is kept so it can be merged after this chunk is
                ' written.
                Dim priorState As CellState = _cells(CInt(BottomCell))
                For cell As Integer = CInt(BottomCell) To CInt(TopCell)
                    _cells(cell) = CellState.Current
                Next

                Dim state As CellState = CellState.Ready
                ' An empty string from WriteBlocks means success; on failure each block is retried
                ' alone, and any failing block marks the chunk's whole cell range BadBlock.
                If CType(_device, IDevice).WriteBlocks(BaseBlock, ZeroData) <> String.Empty Then
                    For BlockOffset As Long = 0 To BlocksPerChunk - 1
                        If CType(_device, IDevice).WriteBlocks(BaseBlock + BlockOffset, TestData) <> String.Empty Then
                            state = CellState.BadBlock
                            BadBlockCount += 1
                        End If
                    Next
                End If
                For cell As Integer = CInt(BottomCell) To CInt(TopCell)
                    _cells(cell) = state
                Next
                ' The larger enum value wins, so BadBlock (3) from the previous chunk is not
                ' overwritten by Ready (1); a NotReady cell simply takes the new state.
                If priorState <> CellState.NotReady Then
                    _cells(CInt(BottomCell)) = CType(Math.Max(CByte(state), CByte(priorState)), CellState)
                End If

                BaseBlock += BlocksPerChunk
                BlocksRemaining -= BlocksPerChunk

                SyncLock Dialogs.[syncLock]
                    ' The percentage is measured against the whole device, which matches scan
                    ' progress because Start sets _firstBlock to 0.
                    _statusText = String.Format(LocalizationHelper.TranslateText(My.Resources.Status_Checking), 100.0 * BaseBlock / CType(_device, IDevice).TotalBlocks(), BadBlockCount)
                End SyncLock

            Loop
        Catch ex As ThreadAbortException

        End Try
    End Sub

    Friend Sub Start()
        ' The scan covers the whole device.
        _firstBlock = 0
        _lastBlock = CType(_device, IDevice).TotalBlocks() - 1
        For i As Integer = 0 To UBound(_cells)
            _cells(i) = CellState.NotReady
        Next
        ' The previous run must have been cleared by WaitForStop first.
        Trace.Assert(SourceCheckThread Is Nothing)
        SourceCheckThread = New Thread(AddressOf SourceCheckBackgroundThread)
        SourceCheckThread.Start()
    End Sub
    Friend Sub [Stop]()
        Trace.Assert(SourceCheckThread IsNot Nothing)
        ' The abort raises ThreadAbortException in the worker, where the Catch block ends it
        ' quietly.
        SourceCheckThread.Abort()
    End Sub
    Friend Function IsStopped() As Boolean
        If SourceCheckThread Is Nothing Then
            Return True
        Else
            Dim state As System.Threading.ThreadState = SourceCheckThread.ThreadState
            If (state And (System.Threading.ThreadState.Stopped Or System.Threading.ThreadState.Aborted)) <> 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Friend Sub WaitForStop()
        Trace.Assert(SourceCheckThread IsNot Nothing)
        Do Until IsStopped()
            Thread.Sleep(100)
        Loop
        ' Setting the field to Nothing lets the assertion in Start pass on the next run.
        SourceCheckThread = Nothing
    End Sub

End Module
