''' <summary>
''' Fills the camera menu from GetCameraDeviceList at load. When an entry is clicked, it splits the
''' entry's "number:name" text into camera_num and camera_name, builds the graph with SetupGraph,
''' gives pnlVideo's handle to SetupVideoWindow and runs comGraph. These module variables are shared
''' with that code, so camera_num is set before SetupGraph, and wid and hei are read only after it
''' succeeds.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim cameras As String() = GetCameraDeviceList()
        If cameras Is Nothing Then
            MessageBox.Show("カメラが接続されていません。")
            Return
        End If

        For Each camera As String In cameras
            mnuCamera.DropDownItems.Add(camera, Nothing, AddressOf mnuCameraItem_Click)
        Next
    End Sub

    ''' <summary>
    ''' ds keeps one graph for the run, so only one camera can be chosen.
    ''' </summary>
    Private Sub mnuCameraItem_Click(sender As Object, e As EventArgs)
        Dim entry As String = CType(sender, ToolStripItem).Text
        Dim pos As Integer = entry.IndexOf(":")
        ' The number ends at the first colon, so "1:Desk Camera" gives 1 and "Desk Camera".
        camera_num = CInt(entry.Substring(0, pos))
        camera_name = entry.Substring(pos + 1)

        If Not SetupGraph() Then
            MessageBox.Show("カメラが接続されていません。")
            Return
        End If

        SetupVideoWindow(pnlVideo.Handle)
        CType(comGraph, IMediaControl).Run()
        Me.Text = "監視カメオ - " & camera_name & " (" & wid & "x" & hei & ")"
        mnuCamera.Enabled = False
    End Sub

    Private Sub mnuVersion_Click(sender As Object, e As EventArgs) Handles mnuVersion.Click
        frmAbout.ShowDialog()
    End Sub
End Class
