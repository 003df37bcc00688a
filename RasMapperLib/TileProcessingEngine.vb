Imports System.Threading.Tasks
Imports TiffAssist

''' <summary>
''' Writes queued tiles on one background task. Queue tiles, then call WaitForExit so that the
''' no-data tiles get written and the task ends.
''' </summary>
Public Class TileProcessingEngine

    ''' <summary>
    ''' Tiles ready to be written to disk, organized in a list of tuples.
    ''' The first item is a tile index and the second is a float array
    ''' of the tile data as if it were row ordered (not tile ordered).
    ''' </summary>
    ''' <remarks>
    ''' A tuple is more memory efficient than a class.
    ''' See, for example: <see cref="QueueTileForWriting"/>
    ''' </remarks>
    Private _tileBag As New Concurrent.ConcurrentBag(Of Tuple(Of Integer, Single()))
    ''' <summary>
    ''' Tiles that need to be written as no data values.
    ''' </summary>
    Private _noDataTileBag As New Concurrent.ConcurrentBag(Of Integer)
    ''' <summary>
    ''' Global instance of an open TiffWriter.
    ''' </summary>
    Private _tw As FloatTiffWriter
    ''' <summary>
    ''' No data tile in a raw byte stream
    ''' </summary>
    Private _noDataBytes As Byte()
    Private _stopRequested As Boolean = False
    Private _numTiles As Integer
    Private _tileProcessingTask As Task
    Private _reporter As Utility.Progress.ProgressReporter
    Private _bufferWritten As Action(Of Single())


    Sub New(ByVal tw As FloatTiffWriter, ByVal bufferFlushed As Action(Of Single()), ByVal prog As Utility.Progress.ProgressReporter)
        _tw = tw
        _numTiles = _tw.GetNumTiles()
        _reporter = prog
        _bufferWritten = bufferFlushed
        Dim tileWidth As Integer = _tw.GetTileWidth()
        'this is a no data tile made of floats
        Dim noDataTilef As Single() = New Single(tileWidth * tileWidth - 1) {}
        Utility.Buffers.ArraySetAllVB(noDataTilef, -9999.0F)
        'this is a no data tile made of bytes
        ReDim _noDataBytes(noDataTilef.Count * 4 - 1)
        ' Four bytes per Single. With a tile width of 256, that is 65536 values and 262144 bytes,
        ' all set to -9999.
        Buffer.BlockCopy(noDataTilef, 0, _noDataBytes, 0, _noDataBytes.Count)
        'create a compressed version of the no data tile if necessary
        _noDataBytes = _tw.GetRawTile(0, _noDataBytes)
    End Sub

    ''' <summary>
    ''' Must run once before WaitForExit, which waits on the task created here.
    ''' </summary>
    Public Sub Start()
        _tileProcessingTask = GetTileProcessingEngine()
        _tileProcessingTask.Start()
    End Sub

    Private Function GetTileProcessingEngine() As Task

        Return New Task(Sub()

                            Dim maxTiles As Integer = 0
                            Dim tilesWrote As Integer = 0

                            Do

                                'An intelligent machine would think about the number of tiles that might ultimately want to be written will fit
                                'in the available working memory HDD and RAM.
                                'However, logistically working around decoding compressed tiff tiles and reencoding them would make it
                                'stunningly complicated.
                                'So let's just see how this goes...

                                If _stopRequested AndAlso _tileBag.Count() = 0 Then
                                    ' Reached only after WaitForExit and once the data bag is
                                    ' empty. Every no-data tile then gets the same precomputed
                                    ' bytes.
                                    Dim sw As Stopwatch = Stopwatch.StartNew()
                                    Dim ntiles As Integer = _noDataTileBag.Count
                                    'make sure to write no data tiles
                                    'these were skipped above to save a lot of
                                    'write headaches.
                                    Do While _noDataTileBag.Count() > 0
                                        Dim nT As Integer = Nothing
                                        If _noDataTileBag.TryTake(nT) Then
                                            _tw.WriteRawTile(nT, _noDataBytes)
                                        End If
                                    Loop
                                    sw.Stop()
                                    Exit Do
                                ElseIf _tileBag.Count() = 0 Then
                                    ' Polls every 50 ms while idle instead of blocking on the bag.
                                    Threading.Thread.Sleep(50)
                                    Continue Do
                                End If

                                maxTiles = Math.Max(maxTiles, _tileBag.Count())
                                tilesWrote += 1
                                ' Counts queued no-data tiles as done. With 30 written, 10 no-data
                                ' queued and 80 tiles, this reports 50.
                                _reporter.ReportProgress(CInt(100 * (tilesWrote + _noDataTileBag.Count()) / _numTiles))
                                'if needed, we are going to try and write a
                                'little faster (depending upon the write buffers)
                                'but "we can handle it!"

                                'tryTake is the concurrent bag object for 
                                'remove and retrieve the item.  Take and add are
                                'also options but would require us to wait for a
                                'timeout.
                                Dim tileTuple As Tuple(Of Integer, Single()) = Nothing
                                ' ConcurrentBag gives no order, so tiles are written in any order
                                ' and the index sets each tile's place.
                                If _tileBag.TryTake(tileTuple) Then
                                    _tw.WriteTile(tileTuple.Item1, tileTuple.Item2) 'write a full tile
                                    ' Hands the array back only after it has been written, so the
                                    ' caller can reuse it from here on.
                                    _bufferWritten(tileTuple.Item2)
                                End If

                            Loop
                        End Sub)

    End Function
    ''' <summary>
    ''' The array is queued by reference. Leave it unchanged until the callback returns it.
    ''' </summary>
    Public Sub QueueTileForWriting(ByVal n As Integer, ByVal values As Single())
        _tileBag.Add(New Tuple(Of Integer, Single())(n, values))
    End Sub
    ''' <summary>
    ''' These tiles are not written until WaitForExit.
    ''' </summary>
    Public Sub QueueNoDataTile(ByVal n As Integer)
        _noDataTileBag.Add(n)
    End Sub
    Public Sub WaitForExit()
        _stopRequested = True
        _tileProcessingTask.Wait()
    End Sub
    ''' <summary>
    ''' Blocks the producer until at most tileCount data tiles are waiting, which bounds the memory
    ''' they hold.
    ''' </summary>
    Public Sub WaitUntilBuffersDeplete(Optional tileCount As Integer = 50)
        Do While QueuedTileCount > tileCount
            Threading.Thread.Sleep(50)
        Loop
    End Sub
    ''' <summary>
    ''' Counts data tiles only. No-data tiles are not included.
    ''' </summary>
    Public ReadOnly Property QueuedTileCount As Integer
        Get
            Return _tileBag.Count
        End Get
    End Property

End Class
