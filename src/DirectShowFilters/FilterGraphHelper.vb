Imports HyperTest_1.ComInterface
Imports HyperTest_1.DirectShowLib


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
    Private Const NOERROR As Integer = 0

    ''' <summary>
    ''' These VFW_S_ codes are non-negative, so each is a success that carries extra information
    ''' rather than an error.
    ''' </summary>
    Private Const VFW_S_DUPLICATE_NAME As Integer = &H4022D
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

    End Sub

    Private Function List_filters(ByRef graphBuilder As IFilterGraph2) As String

        ' Returns Nothing, not an empty string, so callers must check for Nothing before using the
        ' result as text.
        Return Nothing

    End Function '  List_filters

    ' ////////////////////////////////////////////////////////////////////////////////
    Private Sub WaitForPause(ByVal mediaControl As IMediaControl, _
                            Optional ByVal sleepMs As Integer = 80)

    End Sub

    ' ////////////////////////////////////////////////////////////////////////////////
    Private Sub TurnOffRendererSyncSource(ByRef graphBuilder As IFilterGraph2)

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
        Return CInt(S_OK)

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

        ' Always returns S_OK. RetError, ret_WD, ret_HT and ret_tmpName are not assigned here.
        Return CInt(S_OK)

    End Function

    ' ////////////////////////////////////////////////////////////////////////////////
    Public Function ByDirectionAndType(ByVal vSource As IBaseFilter, _
                                       ByVal vDir As RyRTjaol5msOPdLbwC.PinDirection, ByVal MediaType As Guid) As IPin

        ' Returns Nothing for every filter, direction and media type, so callers must check before
        ' using the pin.
        Return Nothing
    End Function
    ' ////////////////////////////////////////////////////////////////////////////////
    Public Function HasAnyOutputPins(ByVal vSource As IBaseFilter, _
                               ByVal vDir As RyRTjaol5msOPdLbwC.PinDirection, ByVal MediaType As Guid) As Integer

        ' Returns 0 for every argument.
        Return CInt(0)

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
        Return CInt(S_OK)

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
