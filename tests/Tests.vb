' ds keeps module state, so every test is in this one class and they run one at a time.
Public Class Tests
    Private Const Cameras As String = "USB Camera=640x480,320x240;Desk Camera=1280x720"

    Public Sub New()
        Environment.SetEnvironmentVariable("DSHOW_CAMERAS", Cameras)
        ' xUnit builds a new Tests instance for each test, so each test starts with this camera
        ' list and a fresh FilterGraph in comGraph.
        comGraph = New FilterGraph()
    End Sub

    <Fact>
    Public Sub CameraListNumbersEachCameraOrIsNothingWithNone()
        Assert.Equal({"0:USB Camera", "1:Desk Camera"}, GetCameraDeviceList())
        ' With the variable cleared no camera is found, and the list is then Nothing rather than
        ' an empty array.
        Environment.SetEnvironmentVariable("DSHOW_CAMERAS", Nothing)
        Assert.Null(GetCameraDeviceList())
    End Sub

    <Fact>
    Public Sub SetupGraphTakesTheCamerasFirstCapability()
        camera_num = 1
        Assert.True(SetupGraph())
        Assert.Equal(1280, wid)
        Assert.Equal(720, hei)
        ' A capability with no format block gives no size, and the camera still starts.
        Environment.SetEnvironmentVariable("DSHOW_CAMERAS", "Odd Camera=,640x480")
        camera_num = 0
        ' Camera 0 is now Odd Camera, whose first listed capability is the empty one.
        Assert.True(SetupGraph())
    End Sub

    <Fact>
    Public Sub SetupGraphIsFalseForNoCamera()
        ' -1 matches no listed camera, and below, 0 matches none once the list is cleared.
        camera_num = -1
        Assert.False(SetupGraph())
        Environment.SetEnvironmentVariable("DSHOW_CAMERAS", Nothing)
        camera_num = 0
        Assert.False(SetupGraph())
    End Sub

    <Fact>
    Public Sub MainWindowShowsTheChosenCamera()
        Using form As New frmMain()
            form.Show()
            Assert.Equal({"0:USB Camera", "1:Desk Camera"}, form.mnuCamera.DropDownItems.Cast(Of ToolStripItem)().Select(Function(item) item.Text))
            ' Item 1 is Desk Camera, so the title shows its 1280x720, and the stub's Run adds one
            ' PictureBox to pnlVideo.
            form.mnuCamera.DropDownItems(1).PerformClick()
            Assert.Equal("監視カメオ - Desk Camera (1280x720)", form.Text)
            Assert.Equal(1, form.pnlVideo.Controls.Count)
            Assert.False(form.mnuCamera.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub VersionDialogHoldsItsPictureAndVersion()
        Using form As New frmAbout()
            form.Show()
            Assert.NotNull(form.PictureBox1.Image)
            Assert.Equal("1.0.0.0", form.Label1.Text)
        End Using
    End Sub
End Class
