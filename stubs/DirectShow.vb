' STAND-IN for Windows DirectShow (quartz.dll, qedit.dll) and its .NET interop library, which this
' machine can't have. It holds only the interfaces, structures, enums and GUIDs that
' DirectShowFilters.FilterGraphHelper calls, and managed FilterGraph, SampleGrabber and source-filter
' classes that do the work with Debian's ffmpeg: ffprobe reads a file's streams, size and duration,
' ffmpeg decodes one RGB24 frame at the sought time. Frames are handed over as DirectShow does:
' BGR, bottom-up, rows padded to four bytes.
Imports System.Diagnostics
Imports System.Globalization
Imports HyperTest_1.DirectShowLib
Imports OpTuH6MUM5iS09lkWw
Imports RyRTjaol5msOPdLbwC

Namespace RyRTjaol5msOPdLbwC
    Public Enum PinDirection
        Input = 0
        Output = 1
    End Enum
End Namespace

Namespace OpTuH6MUM5iS09lkWw
    ''' <summary>
    ''' FILTER_STATE: the state a filter graph is in, or moving to.
    ''' </summary>
    Public Enum TransitionState
        Stopped = 0
        Paused = 1
        Running = 2
    End Enum
End Namespace

Namespace HyperTest_1.DirectShowLib

    Public NotInheritable Class MediaType
        Public Shared ReadOnly Video As New Guid("73646976-0000-0010-8000-00AA00389B71")
        Public Shared ReadOnly Audio As New Guid("73647561-0000-0010-8000-00AA00389B71")
    End Class

    Public NotInheritable Class MediaSubType
        Public Shared ReadOnly RGB24 As New Guid("e436eb7d-524f-11ce-9f53-0020af0ba770")
    End Class

    Public NotInheritable Class FormatType
        Public Shared ReadOnly VideoInfo As New Guid("05589f80-c356-11ce-bf01-00aa0055595a")
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Class AMMediaType
        Public majorType As Guid
        Public subType As Guid
        Public fixedSizeSamples As Boolean
        Public temporalCompression As Boolean
        Public sampleSize As Integer
        Public formatType As Guid
        Public unkPtr As IntPtr
        Public formatSize As Integer
        Public formatPtr As IntPtr
    End Class

    <StructLayout(LayoutKind.Sequential)>
    Public Structure DsRect
        Public left, top, right, bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=2)>
    Public Structure BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
        Public Compression As Integer
        Public ImageSize As Integer
        Public XPelsPerMeter As Integer
        Public YPelsPerMeter As Integer
        Public ClrUsed As Integer
        Public ClrImportant As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Class VideoInfoHeader
        Public SrcRect As DsRect
        Public TargetRect As DsRect
        Public BitRate As Integer
        Public BitErrorRate As Integer
        Public AvgTimePerFrame As Long
        Public BmiHeader As BitmapInfoHeader
    End Class

    Public Class DsLong
        Private ReadOnly m_value As Long
        Public Sub New(ByVal value As Long)
            m_value = value
        End Sub
        Public Function ToInt64() As Long
            Return m_value
        End Function
    End Class

    Public Structure FilterInfo
        Public achName As String
    End Structure

    Public Enum AMSeekingSeekingFlags
        NoPositioning = 0
        AbsolutePositioning = 1
    End Enum

    Public NotInheritable Class DsUtils
        ''' <summary>
        ''' This stub frees only the format block and ignores unkPtr, unlike DirectShowLib's
        ''' FreeAMMediaType, which also releases that pointer.
        ''' </summary>
        Public Shared Sub FreeAMMediaType(ByVal mt As AMMediaType)
            If mt.formatPtr <> IntPtr.Zero Then Marshal.FreeCoTaskMem(mt.formatPtr)
            mt.formatPtr = IntPtr.Zero
            mt.formatSize = 0
        End Sub
    End Class

    Public Interface IBaseFilter
        Function EnumPins(ByRef ppEnum As IEnumPins) As Integer
        Function QueryFilterInfo(ByRef pInfo As FilterInfo) As Integer
    End Interface

    Public Interface IPin
        Function QueryDirection(ByRef pPinDir As PinDirection) As Integer
        Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer
    End Interface

    Public Interface IEnumPins
        Function [Next](ByVal cPins As Integer, ByVal ppPins As IPin(), ByVal pcFetched As IntPtr) As Integer
    End Interface

    Public Interface IEnumMediaTypes
        Function [Next](ByVal cMediaTypes As Integer, ByVal ppMediaTypes As AMMediaType(), ByVal pcFetched As IntPtr) As Integer
    End Interface

    Public Interface IEnumFilters
        Function [Next](ByVal cFilters As Integer, ByVal ppFilter As IBaseFilter(), ByVal pcFetched As IntPtr) As Integer
    End Interface

    Public Interface IFilterGraph2
        Function AddFilter(ByVal pFilter As IBaseFilter, ByVal pName As String) As Integer
        Function EnumFilters(ByRef ppEnum As IEnumFilters) As Integer
        Function Connect(ByVal ppinOut As IPin, ByVal ppinIn As IPin) As Integer
        Function AddSourceFilter(ByVal lpcwstrFileName As String, ByVal lpcwstrFilterName As String, ByRef ppFilter As IBaseFilter) As Integer
    End Interface

    Public Interface IMediaControl
        Function Pause() As Integer
        Function [Stop]() As Integer
        Function GetState(ByVal msTimeout As Integer, ByRef pfs As TransitionState) As Integer
    End Interface

    Public Interface IMediaSeeking
        Function GetDuration(ByRef pDuration As Long) As Integer
        Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer
    End Interface

    Public Interface IReferenceClock
    End Interface

    Public Interface IMediaFilter
        Function SetSyncSource(ByVal pClock As IReferenceClock) As Integer
    End Interface

    Public Interface ISampleGrabber
        Function SetOneShot(ByVal OneShot As Boolean) As Integer
        Function SetMediaType(ByVal pmt As AMMediaType) As Integer
        Function GetConnectedMediaType(ByVal pmt As AMMediaType) As Integer
        Function SetBufferSamples(ByVal BufferThem As Boolean) As Integer
        Function GetCurrentBuffer(ByRef pBufferSize As Integer, ByVal pBuffer As IntPtr) As Integer
    End Interface

    Friend Module HResults
        Friend Const S_OK As Integer = 0
        Friend Const S_FALSE As Integer = 1
        Friend Const E_FAIL As Integer = &H80004005
        Friend Const E_POINTER As Integer = &H80004003
        Friend Const VFW_E_NOT_FOUND As Integer = &H80040216
        Friend Const VFW_E_CANNOT_CONNECT As Integer = &H80040217
        Friend Const VFW_E_WRONG_STATE As Integer = &H80040227
        Friend Const VFW_E_UNSUPPORTED_STREAM As Integer = &H80040265

        ''' <summary>
        ''' Runs an ffmpeg tool and returns what it wrote to standard output; Nothing when it failed.
        ''' </summary>
        Friend Function RunTool(ByVal tool As String, ByVal arguments As String) As Byte()
            Dim info As New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Try
                Using p As Process = Process.Start(info)
                    AddHandler p.ErrorDataReceived, Sub(s, e) Return
                    p.BeginErrorReadLine()
                    Dim output As New MemoryStream()
                    p.StandardOutput.BaseStream.CopyTo(output)
                    p.WaitForExit()
                    If p.ExitCode <> 0 Then Return Nothing
                    Return output.ToArray()
                End Using
            Catch ex As ComponentModel.Win32Exception
                Return Nothing
            End Try
        End Function
    End Module

    ''' <summary>
    ''' Enumerates a fixed list of pins, media types or filters.
    ''' </summary>
    Friend Class ItemEnum
        Implements IEnumPins, IEnumMediaTypes, IEnumFilters
        Private ReadOnly m_items As IList
        Private m_index As Integer

        Friend Sub New(ByVal items As IList)
            m_items = items
        End Sub

        Private Function NextItems(ByVal count As Integer, ByVal target As Array, ByVal pcFetched As IntPtr) As Integer
            Dim fetched As Integer = 0
            Do While fetched < count AndAlso m_index < m_items.Count
                target.SetValue(m_items(m_index), fetched)
                fetched += 1
                m_index += 1
            Loop
            If pcFetched <> IntPtr.Zero Then Marshal.WriteInt32(pcFetched, fetched)
            Return If(fetched = count, S_OK, S_FALSE)
        End Function

        Private Function NextPins(ByVal cPins As Integer, ByVal ppPins As IPin(), ByVal pcFetched As IntPtr) As Integer Implements IEnumPins.Next
            Return NextItems(cPins, ppPins, pcFetched)
        End Function
        Private Function NextTypes(ByVal cMediaTypes As Integer, ByVal ppMediaTypes As AMMediaType(), ByVal pcFetched As IntPtr) As Integer Implements IEnumMediaTypes.Next
            Return NextItems(cMediaTypes, ppMediaTypes, pcFetched)
        End Function
        Private Function NextFilters(ByVal cFilters As Integer, ByVal ppFilter As IBaseFilter(), ByVal pcFetched As IntPtr) As Integer Implements IEnumFilters.Next
            Return NextItems(cFilters, ppFilter, pcFetched)
        End Function
    End Class

    Friend Class StubPin
        Implements IPin
        Friend ReadOnly Direction As PinDirection
        Friend ReadOnly MajorType As Guid
        Friend ReadOnly Owner As Object

        Friend Sub New(ByVal owner As Object, ByVal direction As PinDirection, ByVal majorType As Guid)
            Me.Owner = owner
            Me.Direction = direction
            Me.MajorType = majorType
        End Sub

        Public Function QueryDirection(ByRef pPinDir As PinDirection) As Integer Implements IPin.QueryDirection
            pPinDir = Direction
            Return S_OK
        End Function

        Public Function EnumMediaTypes(ByRef ppEnum As IEnumMediaTypes) As Integer Implements IPin.EnumMediaTypes
            ppEnum = New ItemEnum(If(MajorType = Guid.Empty, New AMMediaType() {}, New AMMediaType() {New AMMediaType With {.majorType = MajorType}}))
            Return S_OK
        End Function
    End Class

    ''' <summary>
    ''' A filter with a name and its pins.
    ''' </summary>
    Public MustInherit Class StubFilter
        Implements IBaseFilter
        Friend Name As String
        Friend ReadOnly Pins As New List(Of StubPin)

        Public Function EnumPins(ByRef ppEnum As IEnumPins) As Integer Implements IBaseFilter.EnumPins
            ppEnum = New ItemEnum(Pins.ToArray())
            Return S_OK
        End Function

        Public Function QueryFilterInfo(ByRef pInfo As FilterInfo) As Integer Implements IBaseFilter.QueryFilterInfo
            pInfo.achName = Name
            Return S_OK
        End Function
    End Class

    ''' <summary>
    ''' The source filter of a file: one output pin for each video and audio stream ffprobe finds.
    ''' </summary>
    Friend Class SourceFilter
        Inherits StubFilter
        Friend ReadOnly FileName As String
        Friend Width As Integer
        Friend Height As Integer
        Friend Duration As Long

        Friend Sub New(ByVal fileName As String, ByVal name As String)
            Me.FileName = fileName
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Reads the streams, size and duration with ffprobe; False when the file holds no stream ffprobe knows.
        ''' </summary>
        Friend Function Probe() As Boolean
            Dim output As Byte() = RunTool("ffprobe", "-v error -show_entries stream=codec_type,width,height:format=duration -of default=noprint_wrappers=1 """ & FileName & """")
            If output Is Nothing Then Return False
            For Each line As String In Text.Encoding.UTF8.GetString(output).Split(ChrW(10))
                Dim pair As String() = line.Trim().Split("="c)
                If pair.Length <> 2 Then Continue For
                Select Case pair(0)
                    Case "codec_type"
                        If pair(1) = "video" AndAlso Width = 0 Then Pins.Add(New StubPin(Me, PinDirection.Output, MediaType.Video))
                        If pair(1) = "audio" Then Pins.Add(New StubPin(Me, PinDirection.Output, MediaType.Audio))
                    Case "width"
                        If Width = 0 Then Integer.TryParse(pair(1), Width)
                    Case "height"
                        If Height = 0 Then Integer.TryParse(pair(1), Height)
                    Case "duration"
                        Dim secs As Double
                        If Double.TryParse(pair(1), NumberStyles.Float, CultureInfo.InvariantCulture, secs) Then Duration = CLng(secs * 10000000.0)
                End Select
            Next
            Return Pins.Count > 0
        End Function

        ''' <summary>
        ''' One frame at the position (100-ns units) as bottom-up BGR rows padded to four bytes.
        ''' </summary>
        Friend Function ReadFrame(ByVal position As Long) As Byte()
            Dim secs As String = (position / 10000000.0).ToString("0.###", CultureInfo.InvariantCulture)
            Dim raw As Byte() = RunTool("ffmpeg", "-v error -ss " & secs & " -i """ & FileName & """ -frames:v 1 -vf vflip -f rawvideo -pix_fmt bgr24 -")
            Dim rowBytes As Integer = Width * 3
            If raw Is Nothing OrElse raw.Length < rowBytes * Height Then Return Nothing
            Dim stride As Integer = (rowBytes + 3) And Not 3
            Dim frame(stride * Height - 1) As Byte
            For y As Integer = 0 To Height - 1
                Buffer.BlockCopy(raw, y * rowBytes, frame, y * stride, rowBytes)
            Next
            Return frame
        End Function
    End Class

    ''' <summary>
    ''' The sample grabber: one input pin that takes the media type set on it, and a buffer that keeps the last frame.
    ''' </summary>
    Public Class SampleGrabber
        Inherits StubFilter
        Implements ISampleGrabber
        Friend Wanted As New AMMediaType()
        Friend Source As SourceFilter
        Friend BufferSamples As Boolean
        Friend Frame As Byte()

        Public Sub New()
            Name = "SampleGrabber"
            Pins.Add(New StubPin(Me, PinDirection.Input, Guid.Empty))
        End Sub

        ''' <summary>
        ''' OneShot is ignored here and always gives S_OK. In DirectShow, a one-shot grabber halts
        ''' the graph after it receives one sample.
        ''' </summary>
        Public Function SetOneShot(ByVal OneShot As Boolean) As Integer Implements ISampleGrabber.SetOneShot
            Return S_OK
        End Function

        Public Function SetMediaType(ByVal pmt As AMMediaType) As Integer Implements ISampleGrabber.SetMediaType
            Wanted = New AMMediaType With {.majorType = pmt.majorType, .subType = pmt.subType, .formatType = pmt.formatType}
            Return S_OK
        End Function

        ''' <summary>
        ''' RGB24 with a VideoInfoHeader that the caller frees with DsUtils.FreeAMMediaType.
        ''' </summary>
        Public Function GetConnectedMediaType(ByVal pmt As AMMediaType) As Integer Implements ISampleGrabber.GetConnectedMediaType
            If Source Is Nothing Then Return &H80040209
            Dim stride As Integer = (Source.Width * 3 + 3) And Not 3
            Dim vih As New VideoInfoHeader()
            vih.BmiHeader = New BitmapInfoHeader With {.Size = 40, .Width = Source.Width, .Height = Source.Height, .Planes = 1, .BitCount = 24, .ImageSize = stride * Source.Height}
            pmt.majorType = MediaType.Video
            pmt.subType = MediaSubType.RGB24
            pmt.formatType = FormatType.VideoInfo
            pmt.fixedSizeSamples = True
            pmt.sampleSize = vih.BmiHeader.ImageSize
            pmt.formatSize = Marshal.SizeOf(GetType(VideoInfoHeader))
            pmt.formatPtr = Marshal.AllocCoTaskMem(pmt.formatSize)
            Marshal.StructureToPtr(vih, pmt.formatPtr, False)
            Return S_OK
        End Function

        Public Function SetBufferSamples(ByVal BufferThem As Boolean) As Integer Implements ISampleGrabber.SetBufferSamples
            BufferSamples = BufferThem
            Return S_OK
        End Function

        ''' <summary>
        ''' With a null pBuffer, only the size the buffer needs; VFW_E_WRONG_STATE before a frame came.
        ''' </summary>
        Public Function GetCurrentBuffer(ByRef pBufferSize As Integer, ByVal pBuffer As IntPtr) As Integer Implements ISampleGrabber.GetCurrentBuffer
            If Frame Is Nothing Then Return VFW_E_WRONG_STATE
            If pBuffer <> IntPtr.Zero Then
                If pBufferSize < Frame.Length Then Return E_POINTER
                Marshal.Copy(Frame, 0, pBuffer, Frame.Length)
            End If
            pBufferSize = Frame.Length
            Return S_OK
        End Function
    End Class

    ''' <summary>
    ''' The filter graph manager. Pausing decodes the frame at the current position into every
    ''' connected grabber that buffers samples.
    ''' </summary>
    Public Class FilterGraph
        Implements IFilterGraph2, IMediaControl, IMediaSeeking, IMediaFilter
        Private ReadOnly m_filters As New List(Of IBaseFilter)
        Private m_state As TransitionState = TransitionState.Stopped
        Private m_position As Long
        Private m_duration As Long

        ''' <summary>
        ''' Only a SampleGrabber takes pName in this stub; other filters keep their own names. In
        ''' DirectShow, AddFilter gives every filter the name passed in.
        ''' </summary>
        Public Function AddFilter(ByVal pFilter As IBaseFilter, ByVal pName As String) As Integer Implements IFilterGraph2.AddFilter
            Dim grabber As SampleGrabber = TryCast(pFilter, SampleGrabber)
            If grabber IsNot Nothing AndAlso pName IsNot Nothing Then grabber.Name = pName
            m_filters.Add(pFilter)
            Return S_OK
        End Function

        Public Function EnumFilters(ByRef ppEnum As IEnumFilters) As Integer Implements IFilterGraph2.EnumFilters
            ppEnum = New ItemEnum(m_filters.ToArray())
            Return S_OK
        End Function

        Public Function AddSourceFilter(ByVal lpcwstrFileName As String, ByVal lpcwstrFilterName As String, ByRef ppFilter As IBaseFilter) As Integer Implements IFilterGraph2.AddSourceFilter
            If Not File.Exists(lpcwstrFileName) Then Return VFW_E_NOT_FOUND
            Dim source As New SourceFilter(lpcwstrFileName, If(lpcwstrFilterName, lpcwstrFileName))
            If Not source.Probe() Then Return VFW_E_UNSUPPORTED_STREAM
            m_duration = Math.Max(m_duration, source.Duration)
            m_filters.Add(source)
            ppFilter = source
            Return S_OK
        End Function

        ''' <summary>
        ''' Joins a source's video pin to a grabber that asks for video (or for any type).
        ''' </summary>
        Public Function Connect(ByVal ppinOut As IPin, ByVal ppinIn As IPin) As Integer Implements IFilterGraph2.Connect
            ' This stub joins a source's video pin straight to a grabber. DirectShow's Connect can
            ' also insert intermediate filters, such as decoders, between the two pins.
            Dim pinOut As StubPin = TryCast(ppinOut, StubPin), pinIn As StubPin = TryCast(ppinIn, StubPin)
            If pinOut Is Nothing OrElse pinIn Is Nothing Then Return E_POINTER
            Dim source As SourceFilter = TryCast(pinOut.Owner, SourceFilter), grabber As SampleGrabber = TryCast(pinIn.Owner, SampleGrabber)
            If source Is Nothing OrElse grabber Is Nothing OrElse pinOut.MajorType <> MediaType.Video Then Return VFW_E_CANNOT_CONNECT
            If grabber.Wanted.majorType <> Guid.Empty AndAlso grabber.Wanted.majorType <> MediaType.Video Then Return VFW_E_CANNOT_CONNECT
            If source.Width <= 0 OrElse source.Height <= 0 Then Return VFW_E_CANNOT_CONNECT
            grabber.Source = source
            Return S_OK
        End Function

        ''' <summary>
        ''' Here pausing decodes the frame synchronously and returns S_OK or E_FAIL. DirectShow's
        ''' Pause may return S_FALSE while filters are still completing the transition.
        ''' </summary>
        Public Function Pause() As Integer Implements IMediaControl.Pause
            Dim result As Integer = S_OK
            For Each grabber As SampleGrabber In m_filters.OfType(Of SampleGrabber)()
                If grabber.Source Is Nothing OrElse Not grabber.BufferSamples Then Continue For
                grabber.Frame = grabber.Source.ReadFrame(m_position)
                If grabber.Frame Is Nothing Then result = E_FAIL
            Next
            If result = S_OK Then m_state = TransitionState.Paused
            Return result
        End Function

        Public Function [Stop]() As Integer Implements IMediaControl.Stop
            m_state = TransitionState.Stopped
            Return S_OK
        End Function

        ''' <summary>
        ''' msTimeout is ignored and the stored state is final. DirectShow's GetState can report
        ''' VFW_S_STATE_INTERMEDIATE while a transition is still under way.
        ''' </summary>
        Public Function GetState(ByVal msTimeout As Integer, ByRef pfs As TransitionState) As Integer Implements IMediaControl.GetState
            pfs = m_state
            Return S_OK
        End Function

        Public Function GetDuration(ByRef pDuration As Long) As Integer Implements IMediaSeeking.GetDuration
            pDuration = m_duration
            Return S_OK
        End Function

        ''' <summary>
        ''' This stub applies only an absolute current position, clamped to 0..duration, and ignores
        ''' the stop position and relative flags. DirectShow's SetPositions also honours relative
        ''' seeks and a stop position.
        ''' </summary>
        Public Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
            If pCurrent IsNot Nothing AndAlso dwCurrentFlags = AMSeekingSeekingFlags.AbsolutePositioning Then m_position = Math.Max(0, Math.Min(pCurrent.ToInt64(), m_duration))
            Return S_OK
        End Function

        ''' <summary>
        ''' The clock is ignored in this stub. In DirectShow this sets the graph's reference clock,
        ''' and Nothing makes the graph run with no clock.
        ''' </summary>
        Public Function SetSyncSource(ByVal pClock As IReferenceClock) As Integer Implements IMediaFilter.SetSyncSource
            Return S_OK
        End Function
    End Class
End Namespace
