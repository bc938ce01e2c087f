' Shows a video capture device in a host window through a DirectShow filter graph. SetupGraph
' finds the device at index camera_num among the video input devices and binds it to a filter. It
' adds that filter to the shared comGraph, applies the first capability listed on its first output
' pin, stores that size in wid and hei, and lets the graph render the rest. SetupVideoWindow works
' on the renderer that Render adds, so it belongs after SetupGraph succeeds. GetCameraDeviceList
' gives index-prefixed names matching camera_num.
Option Strict On

Imports System.Runtime.InteropServices
Imports DirectShowLib

Module ds

    ''' <summary>
    ''' Set by SetupCameraSetting from the applied capability; they stay 0 until SetupGraph reaches
    ''' that step.
    ''' </summary>
    Public wid As Integer
    Public hei As Integer

    ''' <summary>
    ''' Created at module load and shared by every routine here, so repeated SetupGraph calls add to
    ''' this same graph.
    ''' </summary>
    Public comGraph As New FilterGraph
    ''' <summary>
    ''' The default -1 is not a valid index, so SetupGraph returns False until this is set.
    ''' </summary>
    Public camera_num As Integer = -1
    Public camera_name As String = ""

    ''' <summary>
    ''' Returns False on any exception in either stage, and True only after the pin is configured
    ''' and rendered; a failure after AddFilter leaves the filter in comGraph.
    ''' </summary>
    Function SetupGraph() As Boolean
        Dim CCamera As DsDevice = Nothing
        Dim FCamera As IBaseFilter = Nothing
        Try
            'デバイスを得る
            CCamera = GetCameraDevice(camera_num)
            ' Thrown only so the Catch below turns a missing device into False.
            If CCamera Is Nothing Then
                Throw New Exception("カメラが接続されていません。")
            End If

            'フィルタを得る
            FCamera = GetCameraFilter(CCamera)

            'フィルタグラフに追加する
            CType(comGraph, IGraphBuilder).AddFilter(FCamera, "Camera")
        Catch e As Exception
            Return False
        End Try

        'カメラのOUTピンセットを得る
        Dim CameraOutPin As IPin = Nothing
        Try
            ' Uses output pin 0; its format is set before Render so the downstream chain is built
            ' for that size.
            CameraOutPin = DsFindPin.ByDirection(FCamera, PinDirection.Output, 0)

            'カメラのセットアップ
            SetupCameraSetting(CameraOutPin)

            'フィルタグラフのセットアップ
            CType(comGraph, IGraphBuilder).Render(CameraOutPin)
        Catch e As Exception
            Return False
        Finally
            If CameraOutPin IsNot Nothing Then
                ' Released whether or not setup succeeded.
                Marshal.ReleaseComObject(CameraOutPin)
                CameraOutPin = Nothing
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Makes the graph's video window a clipped child of hwnd at 0,0, sized 640x480 regardless of
    ''' wid and hei.
    ''' </summary>
    Sub SetupVideoWindow(ByVal hwnd As IntPtr)
        Dim comVideoWindow As IVideoWindow
        comVideoWindow = CType(comGraph, IVideoWindow)

        '描画するウィンドウを設定する
        comVideoWindow.put_Owner(hwnd)

        'ウィンドウスタイルを設定する
        comVideoWindow.put_WindowStyle(WindowStyle.Child Or _
            WindowStyle.ClipSiblings Or _
            WindowStyle.ClipChildren)

        'ウィンドウのサイズを調整する
        comVideoWindow.SetWindowPosition(0, 0, 640, 480)
        comVideoWindow = Nothing
    End Sub

    ''' <summary>
    ''' Enumerates devices on each call; returns Nothing only when none exist, while an out-of-range
    ''' num such as -1 throws.
    ''' </summary>
    Function GetCameraDevice(ByVal num As Integer) As DsDevice
        Dim videoDevice As DsDevice
        Dim videoDevices() As DsDevice = Nothing

        '解放処理
        videoDevice = Nothing

        'デバイスの列挙
        videoDevices = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)

        'デバイスが見つかった場合は選択されたデバイスを選択
        If (videoDevices.Length > 0) Then
            videoDevice = videoDevices(num)
        Else
            videoDevice = Nothing
        End If

        Return videoDevice
    End Function

    ''' <summary>
    ''' Entries read like "0:name", so the prefix equals the num for GetCameraDevice; no devices
    ''' gives Nothing, not an empty array.
    ''' </summary>
    Function GetCameraDeviceList() As String()
        Dim videoDevices() As DsDevice = Nothing

        'デバイスの列挙
        videoDevices = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)

        'デバイスが見つかった場合は名前の配列を返す
        If (videoDevices.Length > 0) Then
            Dim retStr(videoDevices.Length - 1) As String

            For i As Integer = 0 To videoDevices.Length - 1
                retStr(i) = i.ToString() + ":" + videoDevices(i).Name
            Next
            Return retStr
        Else
            Return Nothing
        End If
    End Function

    'IBaseFilterを得る
    Function GetCameraFilter(ByVal Device As DsDevice) As IBaseFilter
        Dim ppvObj As Object = Nothing
        ' The bound filter comes back through ppvObj.
        Device.Mon.BindToObject(Nothing, Nothing, GetType(IBaseFilter).GUID, ppvObj)
        Return CType(ppvObj, IBaseFilter)
    End Function

    ''' <summary>
    ''' aspX and aspY are never filled in this module.
    ''' </summary>
    Private Structure CameraSetting
        Public Width, Height As Integer
        Public AvgTimePerFrame As Long
        Public aspX, aspY As Integer
    End Structure

    ''' <summary>
    ''' Always applies entry 0; if that entry is not VideoInfo, wid and hei become 0, and an empty
    ''' list throws.
    ''' </summary>
    Private Sub SetupCameraSetting(ByVal CameraPin As IPin)
        Dim i As Integer
        Dim cs As CameraSetting() = DumpCameraSetting(CameraPin)
        i = 0

        '暫定。適当に取る(0)
        SetupCameraOutPin(CameraPin, cs(i))

        wid = cs(i).Width
        hei = cs(i).Height
    End Sub

    ''' <summary>
    ''' The array is indexed like GetStreamCaps; pSCC is sized by the iSize the pin reports and
    ''' reused for every entry.
    ''' </summary>
    Private Function DumpCameraSetting(ByVal CameraPin As IPin) As CameraSetting()
        Dim StreamConfig As IAMStreamConfig = CType(CameraPin, IAMStreamConfig)
        Dim iCount As Integer, iSize As Integer

        StreamConfig.GetNumberOfCapabilities(iCount, iSize)

        Dim CS(iCount - 1) As CameraSetting

        Dim vih As VideoInfoHeader = New VideoInfoHeader()
        Dim vscc As VideoStreamConfigCaps = New VideoStreamConfigCaps()

        Dim pSCC As IntPtr = Marshal.AllocHGlobal(iSize)
        Dim pmt As AMMediaType = Nothing

        For i As Integer = 0 To iCount - 1
            StreamConfig.GetStreamCaps(i, pmt, pSCC)
            ' Only a VideoInfo block holds a VideoInfoHeader; any other capability keeps no size.
            If pmt.formatType = FormatType.VideoInfo AndAlso pmt.formatPtr <> IntPtr.Zero Then
                Marshal.PtrToStructure(pmt.formatPtr, vih)
                Marshal.PtrToStructure(pSCC, vscc)
                CS(i).Width = vih.BmiHeader.Width
                CS(i).Height = vih.BmiHeader.Height
                CS(i).AvgTimePerFrame = vih.AvgTimePerFrame
            End If
            ' Each media type is freed inside the loop once its header has been copied out.
            DsUtils.FreeAMMediaType(pmt)
        Next

        Marshal.FreeHGlobal(pSCC)

        Return CS
    End Function

    ''' <summary>
    ''' Starts from the pin's current format and overwrites only width, height and frame time; other
    ''' formats go back to SetFormat unchanged.
    ''' </summary>
    Private Sub SetupCameraOutPin(ByVal CameraOut As IPin, ByVal CameraSetting As CameraSetting)
        Dim StreamConfig As IAMStreamConfig = CType(CameraOut, IAMStreamConfig)
        Dim pmt As AMMediaType = New AMMediaType()
        Dim vih As VideoInfoHeader = New VideoInfoHeader()

        StreamConfig.GetFormat(pmt)
        If pmt.formatType = FormatType.VideoInfo AndAlso pmt.formatPtr <> IntPtr.Zero Then
            Marshal.PtrToStructure(pmt.formatPtr, vih)

            vih.BmiHeader.Width = CameraSetting.Width
            vih.BmiHeader.Height = CameraSetting.Height
            vih.AvgTimePerFrame = CameraSetting.AvgTimePerFrame

            ' True clears the old contents at formatPtr before the edited header is written into
            ' that same block.
            Marshal.StructureToPtr(vih, pmt.formatPtr, True)
        End If

        StreamConfig.SetFormat(pmt)

        DsUtils.FreeAMMediaType(pmt)
    End Sub

End Module
