Imports HyperTest_1.ComInterface
Imports HyperTest_1.DirectShowLib
Imports System.Runtime.InteropServices


Namespace DirectShowFilters
''' <summary>
''' Module members are shared and need no instance, so any file importing
''' DirectShowFilters.FilterGraphHelper can call them unqualified.
''' </summary>
Friend Module FilterGraphHelper

    ''' <summary>
    ''' The media categories of the extension table and of the rating.
    ''' </summary>
    Friend Enum MediaKind As Byte
        ''' <summary>
        ''' GetSuspRating gives the image and video kinds one formula and the document kind another.
        ''' It sends this value, and any value not listed here, to its Case Else branch.
        ''' </summary>
        HT_MEDIA_TYPE_UNK = 0
        HT_MEDIA_TYPE_IMG = 1
        HT_MEDIA_TYPE_VID = 2
        HT_MEDIA_TYPE_DOC = 3
    End Enum

    ''' <summary>
    ''' HRESULT success means the high bit is clear, so any value of zero or more succeeded. Test
    ''' for success with a sign check, because comparing to S_OK alone would reject the
    ''' informational codes below.
    ''' </summary>
    Private Const S_OK As Integer = 0
    Private Const S_WAIT_CALLBACK As Integer = 1
    ''' <summary>
    ''' NOERROR and S_OK are both zero, so a test against either name checks the same value.
    ''' </summary>
    Private Const NOERROR As Integer = 0

    ''' <summary>
    ''' These VFW_S_ codes are non-negative, so each is a success that carries extra information
    ''' rather than an error.
    ''' </summary>
    Private Const VFW_S_DUPLICATE_NAME As Integer = &H4022D
    ''' <summary>
    ''' WaitForTransition accepts only an exact S_OK from GetState. A return of this code, which
    ''' reports a transition still under way, therefore keeps it polling.
    ''' </summary>
    Private Const VFW_S_STATE_INTERMEDIATE As Integer = &H40237
    Private Const VFW_S_PARTIAL_RENDER As Integer = &H40242
    Private Const VFW_S_AUDIO_NOT_RENDERED As Integer = &H40258
    Private Const VFW_S_CANT_CUE As Integer = &H40268
    ''' <summary>
    ''' The hex literal fills 32 bits, so VB stores it as a negative Integer. That matches an
    ''' HRESULT returned as Int32 and lets the two be compared directly.
    ''' </summary>
    Private Const VFW_E_NOT_CONNECTED As Integer = &H80040209    ' Operation requires all pins to be connected.
    Private Const VFW_E_WRONG_STATE As Integer = &H80040227      ' Operation is not allowed in this state.

    ''' <summary>
    ''' This is the number of polls in WaitForTransition. Each poll can block for up to sleepMs
    ''' inside GetState and then sleeps sleepMs. At the default of 80 ms, one wait can take about
    ''' 140 × 160 ms, roughly 22 seconds, before it gives up.
    ''' </summary>
    Private Const SINGLE_MARGIN_CLAMP As Integer = 140
    ''' <summary>
    ''' This is the default start_fraction for all four grabber entry points, so changing it changes
    ''' all of their defaults at once.
    ''' </summary>
    Private Const SINGLE_MARGIN_VAL As Double = 0.1

    ''' <summary>
    ''' Module fields are shared across the whole process, so concurrent calls into this module read
    ''' and write the same values.
    ''' </summary>
    Private g_ROTCookie As Guid
    Private g_frm As DesignerForms.MainForm

    ' ////////////////////////////////////////////////////////////////////////////////
    Private Sub WaitForTransition(ByRef graphBuilder As IFilterGraph2, _
                                  ByVal TransState As OpTuH6MUM5iS09lkWw.TransitionState, _
                                  Optional ByVal sleepMs As Integer = 80)
        ' The loop polls the graph until GetState reports S_OK with the requested state, then
        ' exits early. Otherwise it returns after the last poll with no result, so callers carry
        ' on whether or not the state was reached.
        Dim state As OpTuH6MUM5iS09lkWw.TransitionState
        For i As Integer = 1 To SINGLE_MARGIN_CLAMP
            ' The cast asks the same filter graph object for IMediaControl. GetState waits up to
            ' sleepMs before it reports.
            If CType(graphBuilder, IMediaControl).GetState(sleepMs, state) = S_OK AndAlso state = TransState Then Exit Sub
            Threading.Thread.Sleep(sleepMs)
        Next
    End Sub

    Private Function List_filters(ByRef graphBuilder As IFilterGraph2) As String

        ' The names of the graph's filters, comma separated.
        Dim names As New List(Of String)
        Dim filters As IEnumFilters = Nothing
        Dim one(0) As IBaseFilter
        ' A missing graph or a failed enumeration both yield an empty string, so the error
        ' messages that append this list still concatenate.
        If graphBuilder Is Nothing OrElse graphBuilder.EnumFilters(filters) < 0 Then Return ""
        ' Next fetches one filter per call. The loop ends on the first result other than S_OK,
        ' which includes the end of the enumeration.
        Do While filters.Next(1, one, IntPtr.Zero) = S_OK
            Dim info As New FilterInfo()
            ' Filters whose info cannot be read are left out without notice. Two filters named
            ' Source and Grabber give "Source, Grabber", in whatever order the enumerator returns
            ' them.
            If one(0).QueryFilterInfo(info) >= 0 Then names.Add(info.achName)
        Loop
        Return String.Join(", ", names)

    End Function '  List_filters

    ' ////////////////////////////////////////////////////////////////////////////////
    Private Sub WaitForPause(ByVal mediaControl As IMediaControl, _
                            Optional ByVal sleepMs As Integer = 80)
        ' The cast works only when mediaControl is the filter graph object itself, as it is in
        ' VidSkin_SampleGrabber, where both interfaces come from the same graph.
        WaitForTransition(CType(mediaControl, IFilterGraph2), OpTuH6MUM5iS09lkWw.TransitionState.Paused, sleepMs)
    End Sub

    ' ////////////////////////////////////////////////////////////////////////////////
    Private Sub TurnOffRendererSyncSource(ByRef graphBuilder As IFilterGraph2)
        ' Clearing the graph's reference clock means samples are no longer held back to match
        ' their presentation times.
        CType(graphBuilder, IMediaFilter).SetSyncSource(Nothing)
    End Sub

    ' ////////////////////////////////////////////////////////////////////////////////
    Friend Function VidSkin_SampleGrabberOLD( _
                                        ByVal CompletePath As String, _
                                        ByRef RetError As String, _
                                        Optional ByVal F_Mode As HyperTest_1.ComInterface.Frame_Mode = HyperTest_1.ComInterface.Frame_Mode.DO_SKINTEST, _
                                        Optional ByRef ret_WD As Integer = Nothing, _
                                        Optional ByRef ret_HT As Integer = Nothing, _
                                        Optional ByVal start_fraction As Single = SINGLE_MARGIN_VAL, _
                                        Optional ByVal target_frames As Integer = 1, _
                                        Optional ByVal step_secs As Double = 2, _
                                        Optional ByVal TempFolder As String = "", _
                                        Optional ByRef ret_tmpName As String = "", _
                                        Optional restrictVID_WD_smaller As Integer = 0, _
                                        Optional restrictVID_HT_smaller As Integer = 0 _
                                        ) As Integer

        ' Always returns S_OK. RetError and the ByRef outputs are not assigned here, so callers
        ' keep whatever values they passed in.
        Return S_OK

    End Function
    ' ////////////////////////////////////////////////////////////////////////////////
    Friend Function VidSkin_SampleGrabber( _
                                        ByVal CompletePath As String, _
                                        ByRef RetError As String, _
                                        Optional ByVal F_Mode As HyperTest_1.ComInterface.Frame_Mode = HyperTest_1.ComInterface.Frame_Mode.DO_SKINTEST, _
                                        Optional ByRef ret_WD As Integer = Nothing, _
                                        Optional ByRef ret_HT As Integer = Nothing, _
                                        Optional ByVal start_fraction As Single = SINGLE_MARGIN_VAL, _
                                        Optional ByVal target_frames As Integer = 1, _
                                        Optional ByVal step_secs As Double = 2, _
                                        Optional ByVal TempFolder As String = "", _
                                        Optional ByRef ret_tmpName As String = "", _
                                        Optional restrictVID_WD_smaller As Integer = 0, _
                                        Optional restrictVID_HT_smaller As Integer = 0 _
                                        ) As Integer

        ' A source filter and an RGB24 sample grabber in one graph. Returns the highest skin
        ' percentage of the frames (S_OK with F_Mode GET_SIZE_ONLY), or a negative code with RetError.
        Dim graph As IFilterGraph2 = Nothing, source As IBaseFilter = Nothing, grabber As ISampleGrabber = Nothing
        ' The same structure first holds the requested type and then the negotiated type filled in
        ' by GetConnectedMediaType. The Finally block frees it on every path.
        Dim mt As New AMMediaType()
        ' best starts at -1 so that any score, including 0, replaces it. If best is still -1 after
        ' the loop, no frame passed the buffer size check.
        Dim best As Integer = -1, bestFrame As System.Drawing.Bitmap = Nothing
        Try
            graph = CType(New FilterGraph(), IFilterGraph2)
            Dim hr As Integer = graph.AddSourceFilter(CompletePath, "Source", source)
            ' Hex of a negative HRESULT gives its eight hex digits, for example 80040209 for
            ' VFW_E_NOT_CONNECTED.
            If hr < 0 Then RetError = "No source filter can read the file (hr 0x" & Hex(hr) & ")" : Return SkinScanning.StatusFailed
            grabber = CType(New SampleGrabber(), ISampleGrabber)
            ' Only the major type, subtype and format type are set. The grabber accepts a
            ' connection matching them, which is why the buffer is read below as 3 bytes per
            ' pixel.
            mt.majorType = MediaType.Video : mt.subType = MediaSubType.RGB24 : mt.formatType = FormatType.VideoInfo
            grabber.SetMediaType(mt)
            graph.AddFilter(CType(grabber, IBaseFilter), "Grabber")
            ' Checking for a video output pin before connecting gives a file without video its own
            ' message instead of a connection failure.
            If HasAnyOutputPins(source, RyRTjaol5msOPdLbwC.PinDirection.Output, MediaType.Video) = 0 Then RetError = "The file has no video stream" : Return SkinScanning.StatusFailed
            ' Guid.Empty selects the grabber's first input pin whatever its types. Connect can
            ' insert intermediate filters, which List_filters then names in the failure message.
            hr = graph.Connect(ByDirectionAndType(source, RyRTjaol5msOPdLbwC.PinDirection.Output, MediaType.Video), ByDirectionAndType(CType(grabber, IBaseFilter), RyRTjaol5msOPdLbwC.PinDirection.Input, Guid.Empty))
            If hr < 0 Then RetError = "Cannot connect the video to the grabber (hr 0x" & Hex(hr) & "); filters: " & List_filters(graph) : Return SkinScanning.StatusFailed
            If grabber.GetConnectedMediaType(mt) < 0 Then RetError = "The grabber has no media type" : Return SkinScanning.StatusFailed
            ' formatPtr is read as a VideoInfoHeader because the requested format type was
            ' VideoInfo.
            Dim vih As VideoInfoHeader = CType(Marshal.PtrToStructure(mt.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
            ret_WD = vih.BmiHeader.Width
            ' A negative biHeight marks a top-down bitmap; only the magnitude is kept as the frame
            ' height.
            ret_HT = Math.Abs(vih.BmiHeader.Height)
            ' With the default limits of 0, any size passes. With limits of 320 and 240, a 640×200
            ' video fails on its height.
            If ret_WD < restrictVID_WD_smaller OrElse ret_HT < restrictVID_HT_smaller Then RetError = "The video is too small: " & ret_WD & "x" & ret_HT : Return SkinScanning.StatusFailed
            ' In size-only mode the method returns after negotiation, with ret_WD and ret_HT set
            ' and nothing seeked or played.
            If F_Mode = Frame_Mode.GET_SIZE_ONLY Then Return S_OK

            ' This makes the grabber keep a copy of the last sample, so GetCurrentBuffer can read
            ' it after the graph pauses.
            grabber.SetBufferSamples(True)
            TurnOffRendererSyncSource(graph)
            Dim control As IMediaControl = CType(graph, IMediaControl), seeking As IMediaSeeking = CType(graph, IMediaSeeking)
            Dim duration As Long
            ' The duration is in 100-nanosecond units, the same units as the positions computed
            ' below.
            seeking.GetDuration(duration)
            ' Each row is rounded up to a multiple of 4 bytes. For a width of 641: 641 × 3 = 1923,
            ' plus 3 gives 1926, and clearing the low two bits gives 1924.
            Dim stride As Integer = (ret_WD * 3 + 3) And Not 3
            ' Math.Max makes at least one frame be attempted when target_frames is 0 or negative.
            For i As Integer = 0 To Math.Max(target_frames, 1) - 1
                ' The position is start_fraction of the duration plus i × step_secs seconds, at
                ' 10,000,000 units per second. For a 600-second video at 0.1 with steps of 2, i =
                ' 0 seeks to 60 s and i = 1 to 62 s.
                Dim pos As Long = CLng(duration * start_fraction + i * step_secs * 10000000.0)
                ' The first position is attempted even when it lies past the end. Later positions
                ' stop the loop once they reach the duration.
                If i > 0 AndAlso pos >= duration Then Exit For
                ' NoPositioning leaves the stop position unchanged; only the current position
                ' moves.
                seeking.SetPositions(New DsLong(pos), AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                ' Pausing cues the graph, which pushes a frame through the grabber without running
                ' playback.
                control.Pause()
                WaitForPause(control)
                Dim size As Integer = 0
                ' The first call passes IntPtr.Zero to learn only the size. The frame is used only
                ' if the buffer holds at least stride × height bytes, so the row copy never reads
                ' past its end.
                If grabber.GetCurrentBuffer(size, IntPtr.Zero) >= 0 AndAlso size >= stride * ret_HT Then
                    ' The buffer holds bottom-up BGR rows; the Bitmap takes them top-down.
                    Dim rows(size - 1) As Byte
                    ' Pinning keeps the garbage collector from moving the array while native code
                    ' writes into it.
                    Dim pinned As GCHandle = GCHandle.Alloc(rows, GCHandleType.Pinned)
                    Try
                        grabber.GetCurrentBuffer(size, pinned.AddrOfPinnedObject())
                    Finally
                        ' Freeing the handle in Finally releases it even when the copy call
                        ' throws.
                        pinned.Free()
                    End Try
                    ' GDI+ lays out 24bpp RGB pixels as B, G, R in memory, the same byte order as
                    ' the RGB24 buffer, so rows copy without any channel swap.
                    Dim frame As New System.Drawing.Bitmap(ret_WD, ret_HT, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                    Dim data As System.Drawing.Imaging.BitmapData = frame.LockBits(New System.Drawing.Rectangle(0, 0, ret_WD, ret_HT), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                    For y As Integer = 0 To ret_HT - 1
                        ' Bitmap row y comes from buffer row height − 1 − y. For a height of 480,
                        ' row 0 starts at 479 × stride. Only width × 3 bytes are copied, skipping
                        ' the padding of both strides, since data.Stride can differ from stride.
                        Marshal.Copy(rows, (ret_HT - 1 - y) * stride, IntPtr.Add(data.Scan0, y * data.Stride), ret_WD * 3)
                    Next
                    frame.UnlockBits(data)
                    Dim wd, ht As Integer, tp As Byte, meta As String = ""
                    ' The grabbed frame is passed in as the image to scan, and the score returned
                    ' decides whether it becomes bestFrame.
                    Dim skin As Integer = SkinScanning.SkinScan_via_dotnet_GdiPlus(CompletePath, wd, ht, tp, False, meta, frame)
                    ' The strict comparison keeps the earliest frame when two frames score the
                    ' same.
                    If skin > best Then
                        best = skin
                        ' The previous best is disposed as it is replaced, so apart from the frame
                        ' just grabbed, only one bitmap stays alive.
                        If bestFrame IsNot Nothing Then bestFrame.Dispose()
                        bestFrame = frame
                    Else
                        frame.Dispose()
                    End If
                End If
                ' The graph is stopped after each frame, so the next seek and pause cue a fresh
                ' frame.
                control.Stop()
                WaitForTransition(graph, OpTuH6MUM5iS09lkWw.TransitionState.Stopped)
            Next
            If best < 0 Then RetError = "No frame could be grabbed; filters: " & List_filters(graph) : Return SkinScanning.StatusFailed
            If TempFolder <> "" Then
                ' The name is the input's base name plus "_frame.jpg": clip.avi gives
                ' clip_frame.jpg in TempFolder. Inputs sharing a base name write to the same file.
                ret_tmpName = Path.Combine(TempFolder, Path.GetFileNameWithoutExtension(CompletePath) & "_frame.jpg")
                bestFrame.Save(ret_tmpName, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
            ' best can only have been replaced by scores above -1, so a value returned here is
            ' zero or more.
            Return best
        Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is ExternalException
            RetError = "The video can't be read: " & ex.Message
            Return SkinScanning.StatusFailed
        Finally
            ' bestFrame is disposed here after any Save and on every early return, so callers get
            ' only the file, never the bitmap.
            If bestFrame IsNot Nothing Then bestFrame.Dispose()
            DsUtils.FreeAMMediaType(mt)
            ' The COM objects are released in the reverse order of their creation: grabber, then
            ' source, then graph.
            For Each o As Object In {grabber, source, graph}
                ' The IsComObject check keeps non-COM objects away from ReleaseComObject, which
                ' throws ArgumentException for them.
                If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
            Next
        End Try

    End Function

    ' ////////////////////////////////////////////////////////////////////////////////
    Public Function ByDirectionAndType(ByVal vSource As IBaseFilter, _
                                       ByVal vDir As RyRTjaol5msOPdLbwC.PinDirection, ByVal MediaType As Guid) As IPin

        ' The first pin of that direction offering that major type (any type for Guid.Empty), or Nothing.
        Dim pins As IEnumPins = Nothing
        Dim pin(0) As IPin
        ' A missing filter or a failed pin enumeration yields Nothing, and HasAnyOutputPins then
        ' reports 0.
        If vSource Is Nothing OrElse vSource.EnumPins(pins) < 0 Then Return Nothing
        Do While pins.Next(1, pin, IntPtr.Zero) = S_OK
            Dim dir As RyRTjaol5msOPdLbwC.PinDirection
            ' Pins whose direction cannot be queried are skipped, like pins of the other
            ' direction.
            If pin(0).QueryDirection(dir) < 0 OrElse dir <> vDir Then Continue Do
            ' Guid.Empty matches the first pin of the right direction without looking at any media
            ' types.
            If MediaType = Guid.Empty Then Return pin(0)
            Dim types As IEnumMediaTypes = Nothing
            Dim mt(0) As AMMediaType
            ' A pin whose media types cannot be enumerated is skipped rather than treated as a
            ' failure.
            If pin(0).EnumMediaTypes(types) < 0 Then Continue Do
            Do While types.Next(1, mt, IntPtr.Zero) = S_OK
                ' Only the major type is compared. The first pin that offers it, among any of its
                ' preferred types, is returned.
                If mt(0).majorType = MediaType Then Return pin(0)
            Loop
        Loop
        Return Nothing
    End Function
    ' ////////////////////////////////////////////////////////////////////////////////
    Public Function HasAnyOutputPins(ByVal vSource As IBaseFilter, _
                               ByVal vDir As RyRTjaol5msOPdLbwC.PinDirection, ByVal MediaType As Guid) As Integer

        ' 1 when the filter has a pin of that direction and major type, else 0.
        Return If(ByDirectionAndType(vSource, vDir, MediaType) Is Nothing, 0, 1)

    End Function

    ' ////////////////////////////////////////////////////////////////////////////////
    Friend Function VidSkin_VRM9OLD( _
                                       ByVal CompletePath As String, _
                                       ByRef RetError As String, _
                                       Optional ByVal F_Mode As HyperTest_1.ComInterface.Frame_Mode = HyperTest_1.ComInterface.Frame_Mode.DO_SKINTEST, _
                                       Optional ByRef ret_WD As Integer = Nothing, _
                                       Optional ByRef ret_HT As Integer = Nothing, _
                                       Optional ByVal start_fraction As Single = SINGLE_MARGIN_VAL, _
                                       Optional ByVal target_frames As Integer = 1, _
                                       Optional ByVal step_secs As Double = 2, _
                                       Optional ByVal TempFolder As String = "", _
                                       Optional ByRef ret_tmpName As String = "", _
                                        Optional restrictVID_WD_smaller As Integer = 0, _
                                       Optional restrictVID_HT_smaller As Integer = 0 _
                                       ) As Integer

        ' Always returns S_OK and leaves every ByRef argument as passed.
        Return S_OK

    End Function

    ' ////////////////////////////////////////////////////////////////////////////////
    Friend Function VidSkin_VRM9( _
                                       ByVal CompletePath As String, _
                                       ByRef RetError As String, _
                                       Optional ByVal F_Mode As HyperTest_1.ComInterface.Frame_Mode = HyperTest_1.ComInterface.Frame_Mode.DO_SKINTEST, _
                                       Optional ByRef ret_WD As Integer = Nothing, _
                                       Optional ByRef ret_HT As Integer = Nothing, _
                                       Optional ByVal start_fraction As Single = SINGLE_MARGIN_VAL, _
                                       Optional ByVal target_frames As Integer = 1, _
                                       Optional ByVal step_secs As Double = 2, _
                                       Optional ByVal TempFolder As String = "", _
                                       Optional ByRef ret_tmpName As String = "", _
                                        Optional restrictVID_WD_smaller As Integer = 0, _
                                       Optional restrictVID_HT_smaller As Integer = 0 _
                                       ) As Integer

    End Function

    ' ////////////////////////////////////////////////////////////////////////////////

    Private Function Enum_filters(ByRef graphBuilder As IFilterGraph2) As String

        ' Returns Nothing, so check for it before concatenating or logging the result.
        Return Nothing
    End Function 'Enum_filters

    ' ////////////////////////////////////////////////////////////////////////////////
    Public Function IsAudioFilt(ByRef filter As IBaseFilter) As Boolean

        ' Reports True for any argument, Nothing included.
        Return True

    End Function
End Module
End Namespace
