' Stand-in for DirectShowLib, the managed wrapper of Windows DirectShow, which is not to be had
' here: only the members that the program calls. The connected video cameras are read from the
' environment variable DSHOW_CAMERAS, "name=WxH,WxH;name=WxH", one capability per WxH; an empty
' size is a capability with no format block. The pin takes only a format among its capabilities.
' The renderer shows one still frame of the pin's format: the camera's name and size on white.

Public Class FilterCategory
    Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86")
End Class

Public Enum PinDirection
    Output
End Enum

<Flags()>
Public Enum WindowStyle
    ClipChildren = &H2000000
    ClipSiblings = &H4000000
    Child = &H40000000
End Enum

Public Class FormatType
    Public Shared ReadOnly VideoInfo As New Guid("05589F80-C356-11CE-BF01-00AA0055595A")
End Class

<StructLayout(LayoutKind.Sequential)>
Public Class AMMediaType
    Public formatType As Guid
    Public formatPtr As IntPtr
End Class

Public Structure BitmapInfoHeader
    Public Width As Integer
    Public Height As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Class VideoInfoHeader
    Public AvgTimePerFrame As Long
    Public BmiHeader As BitmapInfoHeader
End Class

<StructLayout(LayoutKind.Sequential)>
Public Class VideoStreamConfigCaps
End Class

Public Class DsUtils
    Public Shared Sub FreeAMMediaType(mt As AMMediaType)
        Marshal.FreeCoTaskMem(mt.formatPtr)
        mt.formatPtr = IntPtr.Zero
    End Sub
End Class

Public Interface IBaseFilter
End Interface

' The pin reaches the program as a runtime-callable wrapper, which Marshal.ReleaseComObject takes.
<ComImport(), Guid("56A86891-0AD4-11CE-B03A-0020AF0BA770"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IPin
End Interface

<ComImport(), Guid("C6E13340-30AC-11D0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IAMStreamConfig
    Sub SetFormat(pmt As AMMediaType)
    Sub GetFormat(<Out()> ByRef pmt As AMMediaType)
    Sub GetNumberOfCapabilities(ByRef piCount As Integer, ByRef piSize As Integer)
    Sub GetStreamCaps(iIndex As Integer, <Out()> ByRef ppmt As AMMediaType, pSCC As IntPtr)
End Interface

<ComImport(), Guid("56A86892-0AD4-11CE-B03A-0020AF0BA770")>
Friend Class PinWrapper
End Class

Public Class DsDevice
    Public ReadOnly Name As String
    Public ReadOnly Mon As DeviceMoniker
    Friend ReadOnly Caps As New List(Of VideoInfoHeader)

    Private Sub New(entry As String)
        Dim pos As Integer = entry.LastIndexOf("="c)
        Name = entry.Substring(0, pos)
        For Each cap As String In entry.Substring(pos + 1).Split(","c)
            If cap = "" Then Caps.Add(Nothing) : Continue For
            Dim size As String() = cap.Split("x"c)
            Dim vih As New VideoInfoHeader With {.AvgTimePerFrame = 333333}
            vih.BmiHeader.Width = CInt(size(0))
            vih.BmiHeader.Height = CInt(size(1))
            Caps.Add(vih)
        Next
        Mon = New DeviceMoniker(Me)
    End Sub

    Public Shared Function GetDevicesOfCat(category As Guid) As DsDevice()
        Dim devices As New List(Of DsDevice)
        If category = FilterCategory.VideoInputDevice Then
            For Each entry As String In (Environment.GetEnvironmentVariable("DSHOW_CAMERAS") & "").Split(";"c)
                If entry <> "" Then devices.Add(New DsDevice(entry))
            Next
        End If
        Return devices.ToArray()
    End Function
End Class

Public Class DeviceMoniker
    Private ReadOnly device As DsDevice

    Friend Sub New(device As DsDevice)
        Me.device = device
    End Sub

    Public Sub BindToObject(pbc As Object, pmkToLeft As Object, ByRef riidResult As Guid, ByRef ppvResult As Object)
        ' riidResult is ignored and a new CameraFilter is always returned here, while a real
        ' moniker binds to the interface that riid names.
        ppvResult = New CameraFilter(device)
    End Sub
End Class

Friend Class CameraFilter
    Implements IBaseFilter
    Friend ReadOnly OutPin As CameraPin

    Sub New(device As DsDevice)
        OutPin = New CameraPin(device)
    End Sub
End Class

Public Class DsFindPin
    Public Shared Function ByDirection(filter As IBaseFilter, direction As PinDirection, index As Integer) As IPin
        ' direction is ignored and only index 0 yields a pin in this stub, whereas DirectShowLib
        ' walks the filter's pins and returns the index-th one of that direction.
        If index <> 0 Then Return Nothing
        Dim unknown As IntPtr = Marshal.GetIUnknownForObject(CType(filter, CameraFilter).OutPin)
        Return CType(Marshal.GetTypedObjectForIUnknown(unknown, GetType(PinWrapper)), IPin)
    End Function
End Class

Friend Class CameraPin
    Implements IPin, IAMStreamConfig
    Friend ReadOnly Device As DsDevice
    Friend Current As VideoInfoHeader

    Sub New(device As DsDevice)
        Me.Device = device
        Current = device.Caps.Find(Function(cap) cap IsNot Nothing)
    End Sub

    Private Shared Function NewMediaType(vih As VideoInfoHeader) As AMMediaType
        If vih Is Nothing Then Return New AMMediaType()
        Dim mt As New AMMediaType With {.formatType = FormatType.VideoInfo, .formatPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(VideoInfoHeader)))}
        Marshal.StructureToPtr(vih, mt.formatPtr, False)
        Return mt
    End Function

    Sub SetFormat(pmt As AMMediaType) Implements IAMStreamConfig.SetFormat
        Dim vih As New VideoInfoHeader()
        Marshal.PtrToStructure(pmt.formatPtr, vih)
        ' A format outside the capabilities is dropped without any error here, where DirectShow's
        ' SetFormat returns a failure HRESULT.
        If Device.Caps.Exists(Function(cap) cap IsNot Nothing AndAlso cap.BmiHeader.Equals(vih.BmiHeader)) Then Current = vih
    End Sub

    Sub GetFormat(ByRef pmt As AMMediaType) Implements IAMStreamConfig.GetFormat
        pmt = NewMediaType(Current)
    End Sub

    Sub GetNumberOfCapabilities(ByRef piCount As Integer, ByRef piSize As Integer) Implements IAMStreamConfig.GetNumberOfCapabilities
        piCount = Device.Caps.Count
        piSize = Marshal.SizeOf(GetType(VideoStreamConfigCaps))
    End Sub

    Sub GetStreamCaps(iIndex As Integer, ByRef ppmt As AMMediaType, pSCC As IntPtr) Implements IAMStreamConfig.GetStreamCaps
        ' pSCC is never written in this stub, whereas DirectShow fills the
        ' VIDEO_STREAM_CONFIG_CAPS structure it points to.
        ppmt = NewMediaType(Device.Caps(iIndex))
    End Sub
End Class

Public Interface IGraphBuilder
    Sub AddFilter(pFilter As IBaseFilter, pName As String)
    Sub Render(ppinOut As IPin)
End Interface

Public Interface IVideoWindow
    Sub put_Owner(Owner As IntPtr)
    Sub put_WindowStyle(WindowStyle As WindowStyle)
    Sub SetWindowPosition(Left As Integer, Top As Integer, Width As Integer, Height As Integer)
End Interface

Public Interface IMediaControl
    Sub Run()
End Interface

Public Class FilterGraph
    Implements IGraphBuilder, IVideoWindow, IMediaControl
    Private rendered As CameraPin
    Private owner As IntPtr
    Private position As Rectangle

    ' The stand-in renders a camera pin alone, so the graph need not hold the filters.
    Sub AddFilter(pFilter As IBaseFilter, pName As String) Implements IGraphBuilder.AddFilter
    End Sub

    Sub Render(ppinOut As IPin) Implements IGraphBuilder.Render
        Dim unknown As IntPtr = Marshal.GetIUnknownForObject(ppinOut)
        rendered = CType(Marshal.GetObjectForIUnknown(unknown), CameraPin)
        Marshal.Release(unknown)
    End Sub

    Sub put_Owner(Owner As IntPtr) Implements IVideoWindow.put_Owner
        Me.owner = Owner
    End Sub

    ' The renderer's window is always a child control of the owner here.
    Sub put_WindowStyle(WindowStyle As WindowStyle) Implements IVideoWindow.put_WindowStyle
    End Sub

    Sub SetWindowPosition(Left As Integer, Top As Integer, Width As Integer, Height As Integer) Implements IVideoWindow.SetWindowPosition
        position = New Rectangle(Left, Top, Width, Height)
    End Sub

    Sub Run() Implements IMediaControl.Run
        If rendered Is Nothing OrElse owner = IntPtr.Zero Then Return
        Dim size As BitmapInfoHeader = rendered.Current.BmiHeader
        Dim frame As New Bitmap(size.Width, size.Height)
        Using g As Graphics = Graphics.FromImage(frame), font As New Font(FontFamily.GenericSansSerif, size.Height / 12.0F, GraphicsUnit.Pixel)
            g.Clear(Color.White)
            g.DrawString(rendered.Device.Name & " " & size.Width & "x" & size.Height, font, Brushes.Black, 0, 0)
        End Using
        Control.FromHandle(owner).Controls.Add(New PictureBox With {.Bounds = position, .Image = frame, .SizeMode = PictureBoxSizeMode.StretchImage})
    End Sub
End Class
