Imports System.Drawing.Imaging
Imports System.Reflection
Imports OpenTK
Imports OpenTK.Graphics.OpenGL

''' <summary>
''' The viewer's jobs on forms that are shown. Each test makes its own forms, and so its own GL
''' context, on the thread it runs on; the tests of one class run one after another.
''' </summary>
Public Class ViewerTests

    ''' <summary>
    ''' frame.Inp must sit beside the test assembly; several tests load it, and the truncated-file
    ''' test copies it minus its last line.
    ''' </summary>
    Private Shared ReadOnly FramePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "frame.Inp")

    <Fact>
    Public Sub Start_MakesTheMainWindowWithItsOpenMenu()
        ' The application object is built directly and its protected OnCreateMainForm is called by
        ' reflection, then MainForm is read from the base class's non-public property, so the
        ' start-up form is checked without running the message loop.
        Dim app As New Global.OGLmain.My.MyApplication
        Invoke(app, "OnCreateMainForm")
        Dim main As Form = GetType(ApplicationServices.WindowsFormsApplicationBase).GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        ' Showing and pumping messages once lets the form create its handle and menu before they
        ' are inspected.
        main.Show()
        Application.DoEvents()

        Assert.IsType(Of Global.OGLmain.OGLmain)(main)
        Assert.Equal("OpenGL Main", main.Text)
        Dim fileMenu = CType(main.MainMenuStrip.Items(0), ToolStripMenuItem)
        Assert.Equal("ファイル(&F)", fileMenu.Text)
        Assert.Equal("開く(&O)", fileMenu.DropDownItems(0).Text)
        main.Close()
    End Sub

    <Fact>
    Public Sub ShowModel_ReadsTheFileBuildsTheModelAndDrawsEachSectionShape()
        Using viewer = NewViewer()
            ' ShowModel fills the shared OGLcommon.SafranInput from the file and builds
            ' OGLcommon.ModelData from it; both are read back below.
            viewer.ShowModel(FramePath, viewer.Panel1)

            With OGLcommon.SafranInput
                Assert.Equal("Portal frame", .Title)
                Assert.Equal("one section of each kind", .SubTitle)
                ' 3-field @CONT and @UNIT: no inclined roller and no analysis output unit.
                Assert.Equal({1, 0, 2, 0}, {.AnaType, .InclinedRoller, .MaxLoadNum, .PrintOut})
                Assert.Equal({1, 2, 0}, {.InputUnit, .OutputUnit, .AnaOutputUnit})
                Assert.Equal(9.8, .Gfactor)

                ' Node(4) is an index, the fifth node, not node number 4.
                Assert.Equal({1, 2, 3, 4, 5}, .Node.Select(Function(n) n.No))
                Assert.Equal({2000.0, 4500.0}, {.Node(4).x, .Node(4).y})
                Assert.Equal({1, 1, 1}, {.Node(0).U, .Node(0).V, .Node(0).T})

                Assert.Equal({1, 2, 3, 4, 5}, .Elem.Select(Function(e) e.No))
                ' Element 3 runs from node 5 to node 3 and uses section 11.
                Assert.Equal({5, 3, 11}, {.Elem(2).NodeI, .Elem(2).NodeJ, .Elem(2).SectNo})

                ' Section numbers need not be contiguous, so Sect(1) is section 2, not section 1.
                Assert.Equal({1, 2, 8, 10, 11}, .Sect.Select(Function(s) s.No))
                Assert.Equal({300, 150, 6.5, 9}, {.Sect(1).P1, .Sect(1).P2, .Sect(1).P3, .Sect(1).P4})
                Assert.Equal({"", ""}, {.Sect(0).WoodSectName, .Sect(0).WoodGradeName})
                ' Only the last section carries a wood section name and grade name.
                Assert.Equal({"W105x150", "E95-F315"}, {.Sect(4).WoodSectName, .Sect(4).WoodGradeName})
            End With

            ' x 0 to 4000 and y 0 to 4500, padded on every axis by 1/20 of the larger span.
            With OGLcommon.ModelData
                ' Worked: the spans are 4000 and 4500, the larger gives 4500 / 20 = 225, so x runs
                ' -225 to 4225, y -225 to 4725 and z -225 to 225.
                Assert.Equal({-225.0, -225.0, -225.0, 4225.0, 4725.0, 225.0}, {.Xmin, .Ymin, .Zmin, .Xmax, .Ymax, .Zmax})
                ' Each ModelData element holds its section object, whose TypeNo reads directly as
                ' a DB_Shape value.
                Assert.Equal(ClassSections.DB_Shape.Kanagata2, CType(.Elem(2).Sect.TypeNo, ClassSections.DB_Shape))
            End With

            ' Each shape is checked only by a minimum count of pixels near its colour, so the
            ' thresholds are loose lower bounds, not exact areas.
            Dim shot = Pixels(Grab(GLControlIn(viewer.Panel1)))
            Assert.True(Count(shot, Color.LightGray) > 500, "rectangle")
            Assert.True(Count(shot, Color.FromArgb(179, 0, 0)) > 100, "I-shape flanges")
            Assert.True(Count(shot, Color.FromArgb(139, 0, 0)) > 500, "I-shape web and box")
            Assert.True(Count(shot, Color.DarkMagenta) > 500, "pipe")
            Assert.True(Count(shot, Color.FromArgb(182, 144, 95)) > 500, "brass box")
            Assert.True(Count(shot, Color.FromArgb(212, 212, 85)) > 500, "ground grid, yellow at half alpha")
            Assert.True(Count(shot, Color.Red) > 100, "x axis")
            Assert.True(Count(shot, Color.DarkBlue) > 100, "y axis")
        End Using
    End Sub

    <Fact>
    Public Sub ShowModel_ASecondFileReplacesTheFirstAndIsBroughtIntoView()
        Using viewer = NewViewer()
            viewer.ShowModel(FramePath, viewer.Panel1)
            ' The second load goes to the same panel; GLControlIn below asserts that it still
            ' holds exactly one GLControl.
            viewer.ShowModel(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "column.Inp"), viewer.Panel1)

            Assert.Equal({1, 2}, OGLcommon.SafranInput.Node.Select(Function(n) n.No))
            Dim shot = Pixels(Grab(GLControlIn(viewer.Panel1)))
            ' With no pipe pixels left and the box still filling over 500 pixels, the view must
            ' have been refitted to the column rather than kept at the frame's range.
            Assert.Equal(0, Count(shot, Color.DarkMagenta))
            Assert.True(Count(shot, Color.FromArgb(139, 0, 0)) > 500, "the column's box")
        End Using
    End Sub

    <Fact>
    Public Sub ShowModel_WithAFileThatCannotBeOpenedOrRead_ShowsNothing()
        Using viewer = NewViewer()
            ' The ModelData reference is kept to show that a failed load leaves the previous model
            ' object in place.
            Dim model = OGLcommon.ModelData

            ' The folder does not exist, so opening fails; ShowModel must not throw, must add no
            ' GLControl and must leave the node list empty.
            viewer.ShowModel(IO.Path.Combine(IO.Path.GetTempPath(), "no such folder", "frame.Inp"), viewer.Panel1)

            Assert.Same(model, OGLcommon.ModelData)
            Assert.Empty(OGLcommon.SafranInput.Node)
            Assert.Empty(viewer.Panel1.Controls.OfType(Of GLControl)())

            ' The section block runs into the end of the file without its closing 0.
            Dim cut = IO.Path.GetTempFileName()
            Dim lines = IO.File.ReadAllLines(FramePath)
            IO.File.WriteAllLines(cut, lines.Take(lines.Length - 1))
            viewer.ShowModel(cut, viewer.Panel1)

            Assert.Same(model, OGLcommon.ModelData)
            Assert.Empty(viewer.Panel1.Controls.OfType(Of GLControl)())
            ' Closed again: nothing else holds it.
            IO.File.Open(cut, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
            IO.File.Delete(cut)
        End Using
    End Sub

    <Fact>
    Public Sub Mouse_ZoomsPansAndOrbitsAndTheMiddleButtonResetsTheView_ResizeFollowsTheWindow()
        Using viewer = NewViewer()
            viewer.ShowModel(FramePath, viewer.Panel1)
            Dim glc = GLControlIn(viewer.Panel1)
            Dim first = Pixels(Grab(glc))

            ' One forward wheel notch, delta 120; more pipe pixels afterwards means the view moved
            ' closer.
            Invoke(glc, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 400, 300, 120))
            Dim zoomed = Pixels(Grab(glc))
            Assert.True(Count(zoomed, Color.DarkMagenta) > Count(first, Color.DarkMagenta), "wheel zooms in")

            ' Drag sends down, move and up through the control's protected handlers, so the
            ' viewer's own mouse code runs as it would for real input.
            Drag(glc, MouseButtons.Left, 40, 0)
            Dim panned = Pixels(Grab(glc))
            Assert.False(panned.SequenceEqual(zoomed), "left drag pans")

            ' Painted at each of 48 small steps: more paints than the modelview stack holds.
            Drag(glc, MouseButtons.Right, 60, 30, 48)
            Assert.False(Pixels(Grab(glc)).SequenceEqual(panned), "right drag orbits")

            ' After zoom, pan and orbit, the middle button must restore the first frame pixel for
            ' pixel.
            Invoke(glc, "OnMouseDown", New MouseEventArgs(MouseButtons.Middle, 1, 400, 300, 0))
            Assert.True(Pixels(Grab(glc)).SequenceEqual(first), "middle button resets")

            ' Panel1 follows the form at a fixed margin: a 700 by 500 form gives a 681 by 457
            ' panel, and the GLControl then fills the panel's client area.
            viewer.Size = New Size(700, 500)
            Application.DoEvents()
            Assert.Equal(New Size(700 - 19, 500 - 43), viewer.Panel1.Size)
            Assert.Equal(viewer.Panel1.ClientSize, glc.Size)
            Assert.True(Count(Pixels(Grab(glc)), Color.DarkMagenta) > 500)
        End Using
    End Sub

    <Fact>
    Public Sub HostCalls_ShowTheModelInTheHostsPanel_ResetTheView_AndRedrawFromTheDataHeld()
        ' The viewer form is shown, but it draws into the host's panel, as a host program would
        ' call it.
        Using host = ShownHost(), viewer = NewViewer()
            Dim pnl = CType(host.Controls(0), Panel)

            viewer.ShowModel(FramePath, pnl)
            Dim glc = GLControlIn(pnl)
            Dim first = Pixels(Grab(glc))
            Assert.True(Count(first, Color.DarkMagenta) > 500)

            Invoke(glc, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 300, 200, 120))
            ' ResetPerspective undoes the wheel zoom exactly, giving back the first frame.
            viewer.ResetPerspective()
            Assert.True(Pixels(Grab(glc)).SequenceEqual(first))

            ' Without the pipe's element the redrawn model has no pipe.
            OGLcommon.SafranInput.Elem.RemoveAll(Function(e) e.SectNo = 10)
            ' ModelReDraw rebuilds from the edited SafranInput without rereading the file.
            viewer.ModelReDraw(pnl)
            Assert.Equal(0, Count(Pixels(Grab(glc)), Color.DarkMagenta))
        End Using
    End Sub

    <Fact>
    Public Sub SetRange_FitsTheViewOnlyToBoundsReachingPastTheStoredOnes_ZUpToo()
        Using host = ShownHost()
            Dim pnl = CType(host.Controls(0), Panel)
            Dim view As New ClassOpenGL
            ' With bounds 0 to 1000 on every axis, the eye starts over the centre, x 500.
            view.InitOpenGL(host, pnl, New Vector3(0, 0, 0), New Vector3(1000, 1000, 1000))
            Assert.Equal(500.0F, view.EyeX)

            ' A lowered minimum reaches past the stored bounds: the view is fitted to the new ones.
            view.SetRange(New Vector3(-1000, 0, 0), New Vector3(1000, 1000, 1000))
            ' Fitted to x -1000 to 1000, the centre moves to 0.
            Assert.Equal(0.0F, view.EyeX)
            ' A raised minimum lies inside the stored bounds: the view is kept.
            view.SetRange(New Vector3(500, 0, 0), New Vector3(1000, 1000, 1000))
            ' The stored bounds are not narrowed, so EyeX stays at the centre of -1000 to 1000.
            Assert.Equal(0.0F, view.EyeX)

            ' Z-up: model Z is the vertical, stored as Y. A lower model fits inside.
            OGLcommon.SafranInput.AnaType = 3
            Try
                Dim zUp As New ClassOpenGL
                zUp.InitOpenGL(host, pnl, New Vector3(0, 0, 0), New Vector3(1000, 0, 3000))
                zUp.SetRange(New Vector3(0, 0, 0), New Vector3(1000, 0, 2000))
                ' The eye stays at the centre of the first, taller range 0 to 3000, that is 1500,
                ' because a top of 2000 lies inside it.
                Assert.Equal(1500.0F, zUp.EyeY)
                ' Three InitOpenGL calls on this panel leave a single GLControl, so each init
                ' replaces the previous control.
                Assert.Single(pnl.Controls.OfType(Of GLControl)())
            Finally
                OGLcommon.SafranInput.AnaType = 0
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DrawText_old_DrawsTheLabelOnTheTextBitmap()
        Using host = ShownHost()
            Dim pnl = CType(host.Controls(0), Panel)
            Dim view As New ClassOpenGL
            view.InitOpenGL(host, pnl, New Vector3(0, 0, 0), New Vector3(1000, 1000, 1000))

            view.DrawText_old(0, 0, 0, "AB", 20)

            ' The label's texture is left bound: read it back.
            Dim width, height As Integer
            ' Width and height come from level 0 of the bound texture, so the buffer matches
            ' whatever size DrawText_old chose.
            GL.GetTexLevelParameter(TextureTarget.Texture2D, 0, GetTextureParameter.TextureWidth, width)
            GL.GetTexLevelParameter(TextureTarget.Texture2D, 0, GetTextureParameter.TextureHeight, height)
            ' Three bytes per texel in Bgr order: blue at 3i, green at 3i+1, red at 3i+2.
            Dim bgr(width * height * 3 - 1) As Byte
            GL.GetTexImage(TextureTarget.Texture2D, 0, OpenTK.Graphics.OpenGL.PixelFormat.Bgr, PixelType.UnsignedByte, bgr)
            ' A texel counts as red when red is above 200 and green and blue are below 80; white
            ' needs all three at 255.
            Dim red = Enumerable.Range(0, width * height).Count(Function(i) bgr(3 * i + 2) > 200 AndAlso bgr(3 * i + 1) < 80 AndAlso bgr(3 * i) < 80)
            Dim white = Enumerable.Range(0, width * height).Count(Function(i) bgr(3 * i) = 255 AndAlso bgr(3 * i + 1) = 255 AndAlso bgr(3 * i + 2) = 255)
            Assert.True(red > 20, "red label")
            Assert.True(white > width * height / 2, "blank bitmap around it")
        End Using
    End Sub

    ''' <summary>
    ''' SafranInput is shared by all tests, so its lists are cleared before each viewer is made;
    ''' otherwise one test's nodes would leak into the next, and the failed-load test relies on the
    ''' list being empty.
    ''' </summary>
    Private Shared Function NewViewer() As Global.OGLmain.OGLmain
        With OGLcommon.SafranInput
            .Node.Clear()
            .Elem.Clear()
            .Sect.Clear()
        End With
        Dim viewer As New Global.OGLmain.OGLmain
        viewer.Show()
        Application.DoEvents()
        Return viewer
    End Function

    ''' <summary>A shown form filled by a panel, as a host program hands the viewer one.</summary>
    Private Shared Function ShownHost() As Form
        ' A client area of 640 by 480; the docked panel fills it.
        Dim host As New Form With {.ClientSize = New Size(640, 480)}
        host.Controls.Add(New Panel With {.Dock = DockStyle.Fill})
        host.Show()
        Application.DoEvents()
        Return host
    End Function

    Private Shared Function GLControlIn(pnl As Panel) As GLControl
        ' Assert.Single both returns the control and fails when the panel holds none or more than
        ' one.
        Return Assert.Single(pnl.Controls.OfType(Of GLControl)())
    End Function

    Private Shared Function Grab(glc As GLControl) As Bitmap
        ' DoEvents lets pending resizes and input settle, then Refresh paints at once before
        ' GrabScreenshot reads the frame.
        Application.DoEvents()
        glc.Refresh()
        Return glc.GrabScreenshot()
    End Function

    ''' <summary>B, G, R, A bytes of every pixel.</summary>
    Private Shared Function Pixels(bmp As Bitmap) As Byte()
        ' Locking as 32bpp ARGB gives B, G, R, A bytes per pixel whatever the bitmap's own format.
        Dim data = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim bytes(data.Stride * data.Height - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(data.Scan0, bytes, 0, bytes.Length)
        bmp.UnlockBits(data)
        Return bytes
    End Function

    Private Shared Function Count(bgra As Byte(), col As Color) As Integer
        Dim n As Integer
        ' Stepping by 4 visits each pixel; alpha is ignored and each channel may differ by up to
        ' 2, so near shades count too.
        For i = 0 To bgra.Length - 4 Step 4
            If Math.Abs(CInt(bgra(i)) - col.B) <= 2 AndAlso Math.Abs(CInt(bgra(i + 1)) - col.G) <= 2 AndAlso Math.Abs(CInt(bgra(i + 2)) - col.R) <= 2 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Moves from (300, 300) in equal integer fractions of (dx, dy); with dx 60 over 48 steps each
    ''' move advances 1 or 2 pixels, and the last step lands exactly on 300 + dx.
    ''' </summary>
    Private Shared Sub Drag(glc As GLControl, button As MouseButtons, dx As Integer, dy As Integer, Optional steps As Integer = 1)
        Invoke(glc, "OnMouseDown", New MouseEventArgs(button, 1, 300, 300, 0))
        For i = 1 To steps
            Invoke(glc, "OnMouseMove", New MouseEventArgs(button, 0, 300 + dx * i \ steps, 300 + dy * i \ steps, 0))
            ' Painting at each step draws every move as it arrives, not just the final position.
            glc.Refresh()
        Next
        Invoke(glc, "OnMouseUp", New MouseEventArgs(button, 1, 300 + dx, 300 + dy, 0))
    End Sub

    ''' <summary>Calls a protected method, as the window system's input would.</summary>
    Private Shared Sub Invoke(target As Object, method As String, ParamArray args As Object())
        ' Searches non-public instance methods, inherited protected ones included, by name and
        ' parameter count; First takes the first overload that matches and throws when none does.
        Dim found = target.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).First(Function(m) m.Name = method AndAlso m.GetParameters().Length = args.Length)
        found.Invoke(target, args)
    End Sub

End Class
