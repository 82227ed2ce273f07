' Hosts an OpenTK GLControl in a given panel and draws the members of OGLcommon.ModelData.Elem as
' fixed-function solids, with a checkered floor and axis lines. InitOpenGL creates the control and
' wires its events. Each Paint loads the view in SetSight, replays the RotateScaleInfos stack in
' DrawObject, draws through DrawAllModel and swaps buffers. Mouse handlers only edit the
' camera*Mouse vectors and invalidate; SetSight copies them into the working camera on the next
' paint. Gmin and Gmax drive the projection and the initial camera, while the bounds gathered
' during drawing size the floor and axes of the same frame.
Imports OpenTK
Imports OpenTK.Graphics
Imports OpenTK.Graphics.OpenGL
Imports System.Drawing.Imaging

Public Class ClassOpenGL

    ' 20230602 改造2　始
#Region "Private変数"
    ''' <summary>
    ''' True from the end of a completed InitOpenGL until CloseOpenGL. InitOpenGL returns at once
    ''' while it is set, and the mouse handlers ignore input while it is False.
    ''' </summary>
    Private OpenGLFlag As Boolean = False
    ''' <summary>
    ''' InitOpenGL replaces these with the caller's form and panel, so CloseOpenGL can later detach
    ''' the form events and empty the panel.
    ''' </summary>
    Private OpenForm As Form = New Form
    Private OpenPanel As Panel = New Panel
    ''' <summary>
    ''' Each InitOpenGL builds a new control and stores it here, and every GL call in the class
    ''' targets whichever control was stored last.
    ''' </summary>
    Private glControl As OpenTK.GLControl = New OpenTK.GLControl
    ''' <summary>
    ''' Mirror the control size and drive the viewport and aspect ratio in SetProjection. InitOpenGL
    ''' seeds them from the panel, and the Resize handler refreshes them from the control.
    ''' </summary>
    Private _glWidth As Integer = 0
    Private _glHeight As Integer = 0

    ''' <summary>
    ''' Current zoom factor. SetInitScale resets it to InitBigsmall and records its ratio to
    ''' LastBigsmall as a new scale entry.
    ''' </summary>
    Private Bigsmall As Double = 1.0
    Private InitBigsmall As Double = 1.0
    ''' <summary>
    ''' Ordered stack of rotation and scale steps that DrawObject replays on every paint.
    ''' SetInitScale inserts at index 0, so the newest entry is applied first.
    ''' </summary>
    Private RotateScaleInfos As New List(Of RotateScaleInfo)()

    ''' <summary>
    ''' Three times the diagonal of the bounds box. It is used as the initial eye distance and,
    ''' multiplied by 20, as the far clip plane.
    ''' </summary>
    Private eyeDist As Double
    ''' <summary>
    ''' Scale centre and factor from the last SetInitScale call. LastBigsmall at 0 means no scale
    ''' entry has been recorded yet, so the next entry uses Bigsmall as it is.
    ''' </summary>
    Private LastScaleCenterX As Double = 0
    Private LastScaleCenterY As Double = 0
    Private LastBigsmall As Double = 0

    ''' <summary>
    ''' _oldPoint receives the cursor position on every mouse press, and _realPoint receives the X
    ''' and Y properties on a left press.
    ''' </summary>
    Private _oldPoint As PointF
    Private _realPoint As PointF
    ''' <summary>
    ''' Pivot offsets that Map3DTo2D uses around its rotation by RotateX and RotateY.
    ''' </summary>
    Private AxisRotationX As Double = 0.0
    Private AxisRotationY As Double = 0.0

    Private fovy As Double
    Private aspectRatio As Double
    Private nearZ As Double
    Private farZ As Double

    ''' <summary>
    ''' Model units per pixel: the larger of the X and Y spans divided by the control width,
    ''' recalculated in SetProjection.
    ''' </summary>
    Private ScaleFactor As Double

    ' グリッド線描画フラグ　False...  描画しない、True...  描画する
    Private GridLineFlag As Boolean = True
    ''' <summary>
    ''' Model bounds in stored axis order. When AnaType is 3, the Y fields hold the model Z range
    ''' and the Z fields hold the model Y range. InitOpenGL sets them, and SetRange replaces them
    ''' only when new bounds reach past them.
    ''' </summary>
    Private Gmin As OpenTK.Vector3 = New OpenTK.Vector3
    Private Gmax As OpenTK.Vector3 = New OpenTK.Vector3

    ''' <summary>
    ''' Cursor position at the previous press or drag event, so each MouseMove works on the step
    ''' since the last one.
    ''' </summary>
    Private mouseLastX As Integer
    Private mouseLastY As Integer

    ''' <summary>
    ''' The view matrix is built from the plain camera vectors, while the mouse handlers edit the
    ''' *Mouse copies. SetSight copies the *Mouse vectors over the plain ones at each paint, and
    ''' SetInitSight sets both.
    ''' </summary>
    Private cameraPosition As OpenTK.Vector3 = New OpenTK.Vector3(0, 0, 5)
    Private cameraPositionMouse As OpenTK.Vector3 = New OpenTK.Vector3(0, 0, 5)
    Private cameraTarget As OpenTK.Vector3 = New OpenTK.Vector3(0, 0, 0)
    Private cameraTargetMouse As OpenTK.Vector3 = New OpenTK.Vector3(0, 0, 0)
    Private cameraUp As OpenTK.Vector3 = New OpenTK.Vector3(0, 1, 0)
    Private cameraUpMouse As OpenTK.Vector3 = New OpenTK.Vector3(0, 1, 0)

    ''' <summary>
    ''' Pan offset that has been applied to the target. Left drags add to it, and a right drag
    ''' rebuilds it from mouseMovementDistance.
    ''' </summary>
    Private cameraMovingDifference As OpenTK.Vector3
    ''' <summary>
    ''' Sum of all left-drag steps in pixels, after each step has been divided by mouseStep.
    ''' </summary>
    Private mouseMovementDistance As New Vector2
    ''' <summary>
    ''' Wheel zoom level in notches of 120. While it is positive, left-drag steps and wheel deltas
    ''' are divided by it.
    ''' </summary>
    Private mouseStep As Double = 0

    ' ------
    Private ModelNo As Integer = 1
    ''' <summary>
    ''' Texture names created by CreateTexture, in creation order. DrawText_old binds the entry at
    ''' index 0.
    ''' </summary>
    Private Textures As New List(Of Integer)
    ''' <summary>
    ''' Subtracted from the web or inner plate size in glSteel_H and glSteel_B. At 0, the web
    ''' exactly fills the gap between the flanges.
    ''' </summary>
    Private Akisun As Integer = 0

    '20240909
    Private EdgeWidth1 As Single = 1.0
    Private EdgeWidth3 As Single = 3.0
    Private EdgeWidth5 As Single = 5.0
    Private EdgeWidth7 As Single = 7.0

    '-----------------------------------------------------------------------
    Private framebufferID As Integer
    Private textureID As Integer
    Private renderbufferID As Integer

    Private framebufferWidth As Integer = 800
    Private framebufferHeight As Integer = 600

    Private FBOWIDTH As Integer = 512
    Private FBOHEIGHT As Integer = 512

    ''' <summary>
    ''' fb is the framebuffer that DrawText_B binds for its text pass.
    ''' </summary>
    Private fb As Integer
    Private cb As Integer
    Private rb As Integer
    Private width As Integer = 800
    Private height As Integer = 600

    ''' <summary>
    ''' Kept as fields so Convert3DTo2D and Map3DTo2D can project points on the CPU with the
    ''' matrices that were handed to GL.
    ''' </summary>
    Private projectionMatrix As Matrix4 '20230830
    Private modelViewMatrix As Matrix4 '20230830

    ''' <summary>
    ''' Rebuilt on each DrawObject pass. scalingMatrix and inverseTranslationMatrix are reset to
    ''' identity there, and the per-entry scale is folded into translationMatrix.
    ''' </summary>
    Private translationMatrix As Matrix4
    Private inverseTranslationMatrix As Matrix4
    Private modelViewMatrixMoji As Matrix4
    Private scalingMatrix As Matrix4

    Private textRenderer As System.Windows.Forms.TextRenderer
    Private fontTexture As Integer
    Private fontSize As Integer = 24

    ''' <summary>
    ''' Bounds of the raw model coordinates seen by glPolygon and glSteel_P during the current
    ''' DrawAllModel pass, with indexes 0 to 2 for X, Y and Z. ResetMaxAndMinVertex zeroes them each
    ''' pass, so the origin is always inside.
    ''' </summary>
    Private minValueNormalizedCoordinates(2) As Double
    Private maxValueNormalizedCoordinates(2) As Double

    ' ------
#End Region

#Region "Properties"

    Public Property glWidth() As Integer
        Get
            Return _glWidth
        End Get
        Set(ByVal value As Integer)
            _glWidth = value
        End Set
    End Property

    Public Property glHeight() As Integer
        Get
            Return _glHeight
        End Get
        Set(ByVal value As Integer)
            _glHeight = value
        End Set
    End Property

    Public Function CheckBeyondVisibleRange(min As Vector3, max As Vector3) As Boolean
        ' True when the argument bounds reach past the stored ones, so a larger maximum, or a
        ' minimum lowered below the stored one, triggers a reset.
        If OGLcommon.SafranInput.AnaType = 3 Then
            ' The stored bounds hold model Z as Y and model Y as Z, as SetRange stores them.
            min = New Vector3(min.X, min.Z, min.Y)
            max = New Vector3(max.X, max.Z, max.Y)
        End If
        ' Any single axis on either side is enough. For example, a minimum X that is 5 below the
        ' stored one returns True even when every other bound lies inside.
        Dim ResultX01 As Boolean = (min.X - Gmin.X) < 0
        Dim ResultY01 As Boolean = (min.Y - Gmin.Y) < 0
        Dim ResultZ01 As Boolean = (min.Z - Gmin.Z) < 0
        Dim ResultX02 As Boolean = (Gmax.X - max.X) < 0
        Dim ResultY02 As Boolean = (Gmax.Y - max.Y) < 0
        Dim ResultZ02 As Boolean = (Gmax.Z - max.Z) < 0

        Return (ResultX01 Or ResultY01 Or ResultZ01 Or ResultX02 Or ResultY02 Or ResultZ02)
    End Function

    Private eyeX0 As Single = 0
    Private eyeY0 As Single = 0
    Private eyeZ0 As Single = 0
    ''' <summary>
    ''' Each eye coordinate is rounded to two decimals, with halves away from zero, when stored. For
    ''' example, 12.3456 is kept as 12.35.
    ''' </summary>
    Public Property EyeX As Single
        Get
            Return eyeX0
        End Get
        Set(value As Single)
            eyeX0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property
    Public Property EyeY As Single
        Get
            Return eyeY0
        End Get
        Set(value As Single)
            eyeY0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property
    Public Property EyeZ As Single
        Get
            Return eyeZ0
        End Get
        Set(value As Single)
            eyeZ0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property

    Private x0 As Double = 0
    Private y0 As Double = 0
    Private z0 As Double = 0
    Private rx0 As Double = 0
    Private ry0 As Double = 0
    Private rz0 As Double = 0

    ''' <summary>
    ''' X, Y and Z are offsets read by Convert3DTo2D and Map3DTo2D. They are rounded the same way on
    ''' store, so -0.125 becomes -0.13.
    ''' </summary>
    Public Property X As Double
        Get
            Return x0
        End Get
        Set(value As Double)
            x0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property
    Public Property Y As Double
        Get
            Return y0
        End Get
        Set(value As Double)
            y0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property
    Public Property Z As Double
        Get
            Return z0
        End Get
        Set(value As Double)
            z0 = Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Set
    End Property
    ''' <summary>
    ''' Stored in degrees. One 360 is added to a negative value before Mod, so -30 becomes 330 and
    ''' 725 becomes 5. VB Mod keeps the sign of its left side, so an input below -360, such as -400,
    ''' stays negative as -40.
    ''' </summary>
    Public Property RotateX As Double
        Get
            Return rx0
        End Get
        Set(value As Double)
            If value < 0 Then
                value += 360.0
            End If
            rx0 = value Mod 360.0
        End Set
    End Property
    Public Property RotateY As Double
        Get
            Return ry0
        End Get
        Set(value As Double)
            If value < 0 Then
                value += 360.0
            End If
            ry0 = value Mod 360.0
        End Set
    End Property
    Public Property RotateZ As Double
        Get
            Return rz0
        End Get
        Set(value As Double)
            If value < 0 Then
                value += 360.0
            End If
            rz0 = value Mod 360.0
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Takes new bounds only when CheckBeyondVisibleRange finds they reach past the stored ones, so
    ''' a model that only shrinks keeps the old, larger view. When the bounds do change,
    ''' ResetPerspective rebuilds the projection, camera and scale.
    ''' </summary>
    Public Sub SetRange(Modelmin As Vector3, Modelmax As Vector3)
        If CheckBeyondVisibleRange(Modelmin, Modelmax) Then
            Gmin.X = Modelmin.X
            Gmax.X = Modelmax.X

            ' 20231025
            If OGLcommon.SafranInput.AnaType = 3 Then
                ' Same swap as InitOpenGL: the stored Y range takes the model Z, and the stored Z
                ' range takes the model Y.
                Gmin.Y = Modelmin.Z
                Gmin.Z = Modelmin.Y
                Gmax.Y = Modelmax.Z
                Gmax.Z = Modelmax.Y
            Else
                Gmin.Y = Modelmin.Y
                Gmin.Z = Modelmin.Z
                Gmax.Y = Modelmax.Y
                Gmax.Z = Modelmax.Z
            End If

            ResetPerspective()
        End If
    End Sub
    ''' <summary>
    ''' Order matters. SetProjection sets eyeDist and leaves the Modelview mode current, which
    ''' SetInitSight needs for its LoadMatrix. SetInitScale then pushes a scale entry and repaints.
    ''' Each call adds one entry to RotateScaleInfos.
    ''' </summary>
    Public Sub ResetPerspective()
        SetProjection()
        SetInitSight()
        SetInitScale()
    End Sub

#Region "Override関数一覧"
    ''' <summary>
    ''' Second and later calls return at once until CloseOpenGL clears OpenGLFlag, so bounds changes
    ''' after setup have to go through SetRange.
    ''' </summary>
    Public Sub InitOpenGL(Form1 As Form, Panel1 As Panel, Modelmin As Vector3, Modelmax As Vector3, Optional DocType As DockStyle = DockStyle.None)

        If OpenGLFlag = True Then
            Exit Sub
        End If

        OpenGLFlag = False
        ' Seeds the bounds directly, without the reach-past check that SetRange applies.
        Gmin.X = Modelmin.X
        Gmax.X = Modelmax.X

        ' 20231025
        If OGLcommon.SafranInput.AnaType = 3 Then
            Gmin.Y = Modelmin.Z
            Gmin.Z = Modelmin.Y
            Gmax.Y = Modelmax.Z
            Gmax.Z = Modelmax.Y
        Else
            Gmin.Y = Modelmin.Y
            Gmin.Z = Modelmin.Z
            Gmax.Y = Modelmax.Y
            Gmax.Z = Modelmax.Z
        End If

        ' glControlがある場合、入れ替え　20231109
        Dim n As Integer
        ' The first control named glControl in the panel is disposed, which also takes it out of
        ' the panel's Controls. This keeps a second GL control from stacking on the first.
        Dim rm As Integer = -1
        For n = 0 To Panel1.Controls.Count - 1
            If Panel1.Controls(n).Name = "glControl" Then
                rm = n
                Exit For
            End If
        Next
        If rm >= 0 Then Panel1.Controls(rm).Dispose()

        ' The initial size comes from the panel. Dock Fill then keeps the control matching the
        ' panel, and the Resize handler updates the stored size.
        glWidth = Panel1.Width
        glHeight = Panel1.Height

        glControl = New OpenTK.GLControl
        With glControl
            .BackColor = Color.DarkGray
            .Dock = DockStyle.Fill
            .Location = New Point(0, 0)
            .Name = "glControl"
            .Size = New Size(glWidth, glHeight)
            .TabIndex = 0
            .VSync = False
        End With

        ' The form's ResizeEnd reuses the control's Resize handler. CloseOpenGL removes these two
        ' form handlers; the control handlers below are attached to the control that CloseOpenGL
        ' disposes.
        AddHandler Form1.ResizeEnd, New System.EventHandler(AddressOf Me.glControl_Resize)
        AddHandler Form1.Activated, AddressOf Me.glControl_Activated

        AddHandler glControl.MouseDown, AddressOf Me.glControl_MouseDown
        AddHandler glControl.MouseMove, AddressOf Me.glControl_MouseMove
        AddHandler glControl.MouseWheel, AddressOf Me.glControl_MouseWheel

        AddHandler glControl.Load, AddressOf Me.glControl_Load
        AddHandler glControl.Paint, AddressOf Me.glControl_Paint
        AddHandler glControl.Resize, AddressOf Me.glControl_Resize

        Panel1.Controls.Add(glControl)
        GL.Enable(EnableCap.DepthClamp)

        OpenForm = Form1
        OpenPanel = Panel1
        OpenGLFlag = True
    End Sub

    ' OpenGL再設定時でリロード
    Public Sub RedrawOpenGL()
        ' Recomputes the projection from the current bounds and control size, then repaints. The
        ' camera and the scale stack are left as they are.
        SetProjection()
        glControl.Refresh()
    End Sub

    ''' <summary>
    ''' Clear removes every child of the panel, not only the GL control. The control is then
    ''' disposed and the form handlers are detached. When nothing is open, the call does nothing.
    ''' </summary>
    Public Sub CloseOpenGL()
        If OpenGLFlag = True Then
            OpenGLFlag = False
            OpenPanel.Controls.Clear()
            glControl.Dispose()
            RemoveHandler OpenForm.ResizeEnd, AddressOf Me.glControl_Resize
            RemoveHandler OpenForm.Activated, AddressOf Me.glControl_Activated
        End If
    End Sub

    ''' <summary>
    ''' Does its setup only while OpenGLFlag is False. InitOpenGL sets the flag only after adding
    ''' the control, so a Load raised before that point runs the setup and any later Load skips it.
    ''' </summary>
    Private Sub glControl_Load(ByVal sender As Object, ByVal e As EventArgs)

        If OpenGLFlag = True Then
            Exit Sub
        End If

        GL.ClearColor(glControl.BackColor)
        SetProjection()
        ' This is the only place depth testing is switched on, so surfaces hide one another by
        ' depth only after this handler has run.
        GL.Enable(EnableCap.DepthTest)

        SetInitSight()
        SetInitScale()

        glControl.Refresh()

    End Sub

    Private Sub glControl_Activated(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Shared by the control's Resize event and the form's ResizeEnd event. It reads the size from
    ''' the control itself, so the sender does not matter.
    ''' </summary>
    Private Sub glControl_Resize(ByVal sender As Object, ByVal e As EventArgs)

        glWidth = glControl.Width
        glHeight = glControl.Height

        SetProjection()
        glControl.Refresh()

    End Sub

    ''' <summary>
    ''' Order matters. SetSight loads the view matrix, DrawObject stacks the model transforms on top
    ''' of it inside a push and pop, and SwapBuffers then shows the finished back buffer.
    ''' </summary>
    Private Sub glControl_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit)

        SetSight()
        DrawObject()

        ' SwapBuffers
        glControl.SwapBuffers()
    End Sub

#End Region

    ''' <summary>
    ''' Derives the viewing volume from the bounds: eyeDist is three times the box diagonal, the
    ''' vertical lens angle is 20 degrees, near is fixed at 100 and far is 20 times eyeDist. For
    ''' example, Gmin 0 and Gmax (2000, 1000, 600) give a diagonal of about 2315, eyeDist of about
    ''' 6946 and far of about 138900.
    ''' </summary>
    Private Sub SetProjection()

        ' ScaleFactor becomes the larger of the X and Y spans per pixel of control width. For
        ' example, a span of 2000 over 800 pixels gives 2.5.
        Dim ScaX As Double = Math.Abs(Gmax.X - Gmin.X) / glControl.Width
        Dim ScaY As Double = Math.Abs(Gmax.Y - Gmin.Y) / glControl.Width
        Dim ScaZ As Double = Math.Abs(Gmax.Z - Gmin.Z) / glControl.Height

        ScaleFactor = ScaX

        If ScaY > ScaleFactor Then
            ScaleFactor = ScaY
        End If

        eyeDist = Math.Sqrt((Gmax.X - Gmin.X) ^ 2 + (Gmax.Y - Gmin.Y) ^ 2 + (Gmax.Z - Gmin.Z) ^ 2) * 3
        EyeZ = CSng(eyeDist)

        fovy = 20 * (Math.PI / 180.0)

        ' glWidth and glHeight are Integers, but / on them yields a Double, so 800 by 600 gives
        ' 1.333 rather than 1.
        aspectRatio = glWidth / glHeight
        ' nearZ must stay below farZ, which is 60 times the diagonal. So the diagonal has to
        ' exceed 100 / 60, about 1.67 units, or the guard below skips building a new matrix.
        nearZ = 100.0
        farZ = eyeDist * 20

        'OpenGLの描画範囲をウィンドウ全体に設定
        GL.Viewport(0, 0, glWidth, glHeight)

        '画面クリア
        GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit)

        'OpenGLの変換行列から描画座標に設定
        GL.MatrixMode(MatrixMode.Modelview)

        GL.LoadIdentity()
        GL.Color3(1.0F, 1.0F, 1.0F)

        GL.Flush()

        ' カメラ情報設定 //////////////////////////////////////////////////////////
        ' 視野を設定
        ' 20230830
        Try
            ' If any parameter is out of range, projectionMatrix keeps the matrix from the
            ' previous call, and that matrix is loaded below. The guard keeps
            ' CreatePerspectiveFieldOfView from being called with values outside its accepted
            ' ranges.
            If fovy > 0 And fovy <= Math.PI AndAlso aspectRatio > 0 AndAlso nearZ > 0 And nearZ < farZ AndAlso farZ > 0 Then
                projectionMatrix = Matrix4.CreatePerspectiveFieldOfView(fovy, aspectRatio, nearZ, farZ)
            End If
        Catch ex As Exception

        End Try

        ' The projection goes to the Projection stack, and Modelview is then made current again.
        ' SetInitSight and SetSight load their view into whichever mode is current, so this switch
        ' back is required. The alpha blending enabled after it is what lets the half-transparent
        ' floor cells of DrawHplane show the model through them.
        GL.MatrixMode(MatrixMode.Projection)
        GL.LoadMatrix(projectionMatrix)

        ' 注：以下の記述はLookAt関数で記述と重複している場合あり
        GL.MatrixMode(MatrixMode.Modelview)


        ' 半透明ブレンド処理を有効にする
        GL.Enable(EnableCap.Blend)

        ' 各光源の色のブレンド方法を指定する
        GL.BlendFunc(BlendingFactorSrc.SrcAlpha,
                     BlendingFactorDest.OneMinusSrcAlpha)

    End Sub

    ''' <summary>
    ''' Pushes a scale entry centred on (0, 0) at the front of RotateScaleInfos. While LastBigsmall
    ''' is 0, the entry uses Bigsmall itself. Later entries use Bigsmall / LastBigsmall; because
    ''' Bigsmall is reset to InitBigsmall 1.0 each time, that ratio is 1 / 1 = 1 and the image size
    ''' does not change.
    ''' </summary>
    Private Sub SetInitScale()

        Bigsmall = InitBigsmall

        Dim ScaleCenterX As Double = 0
        Dim ScaleCenterY As Double = 0

        Dim rsInfo As New RotateScaleInfo()
        Dim sclInfo As Double
        If LastBigsmall = 0 Then
            sclInfo = Bigsmall
        Else

            sclInfo = (Bigsmall / LastBigsmall)
        End If
        rsInfo.ScaleInfo = New ScaleInfo()
        rsInfo.setScaleInfo(ScaleCenterX, ScaleCenterY, sclInfo)
        RotateScaleInfos.Insert(0, rsInfo)

        LastScaleCenterX = ScaleCenterX
        LastScaleCenterY = ScaleCenterY

        LastBigsmall = Bigsmall

        glControl.Refresh()

    End Sub

    ''' <summary>
    ''' Frames the model from +Z. X0, Y0 and Z0 are the centre of the bounds. Example: Gmin 0 and
    ''' Gmax (2000, 1000, 600) put the eye at (1000, 500, eyeDist) and aim it at (1000, 500, -300).
    ''' </summary>
    Private Sub SetInitSight()

        Dim X0 As Single = (Gmax.X + Gmin.X) / 2.0
        Dim Y0 As Single = (Gmax.Y + Gmin.Y) / 2.0
        Dim Z0 As Single = (Gmax.Z + Gmin.Z) / 2.0

        EyeX = X0
        EyeY = Y0
        EyeZ = CSng(eyeDist)

        cameraPosition = New OpenTK.Vector3(EyeX, EyeY, EyeZ)
        ' The target Z is negated because every drawn vertex has its depth axis negated. Gmin and
        ' Gmax already hold the swapped axes when AnaType is 3, so -Z0 is the box centre in GL
        ' space in both cases.
        cameraTarget = New OpenTK.Vector3(X0, Y0, -Z0)
        cameraUp = New OpenTK.Vector3(0.0F, 1.0F, 0.0F)

        ' Both camera sets start equal. From here on, the mouse handlers change only the *Mouse
        ' vectors.
        cameraPositionMouse = New OpenTK.Vector3(cameraPosition)
        cameraTargetMouse = New OpenTK.Vector3(cameraTarget)
        cameraUpMouse = New OpenTK.Vector3(cameraUp)

        ' Pan and zoom state is cleared as well, so after a reset dragging starts with no offset
        ' and wheel steps are undivided again.
        cameraMovingDifference = New OpenTK.Vector3

        mouseMovementDistance = New OpenTK.Vector2()
        mouseStep = 0

        modelViewMatrix = OpenTK.Matrix4.LookAt(cameraPosition.X, cameraPosition.Y, cameraPosition.Z,
                                                cameraTarget.X, cameraTarget.Y, cameraTarget.Z,
                                                cameraUp.X, cameraUp.Y, cameraUp.Z)
        ' Loaded into the Modelview stack, which SetProjection leaves current.
        GL.LoadMatrix(modelViewMatrix)

    End Sub

    ''' <summary>
    ''' Copies the mouse-edited camera into the working vectors and rebuilds modelViewMatrix.
    ''' CalculationOfRotationDifference and the wheel handler read the working vectors, so between
    ''' two paints they see the camera as it was at the last paint.
    ''' </summary>
    Private Sub SetSight()

        cameraPosition = New OpenTK.Vector3(cameraPositionMouse)
        cameraTarget = New OpenTK.Vector3(cameraTargetMouse)
        cameraUp = New OpenTK.Vector3(cameraUpMouse)

        ' 20230830
        modelViewMatrix = OpenTK.Matrix4.LookAt(cameraPosition.X, cameraPosition.Y, cameraPosition.Z,
                                                cameraTarget.X, cameraTarget.Y, cameraTarget.Z,
                                                cameraUp.X, cameraUp.Y, cameraUp.Z)
        GL.LoadMatrix(modelViewMatrix)

    End Sub

    ''' <summary>
    ''' Full view reset. Offsets and rotations go to 0, RotateScaleInfos is emptied and LastBigsmall
    ''' is zeroed, so SetInitScale records a first entry with the raw Bigsmall. SetInitSight then
    ''' re-centres the camera.
    ''' </summary>
    Private Sub ViewSettingInit()

        X = 0
        Y = 0
        Z = 0
        RotateX = 0
        RotateY = 0
        EyeZ = eyeDist
        RotateScaleInfos.Clear()

        LastBigsmall = 0

        SetInitScale()
        SetInitSight()

    End Sub

    ''' <summary>
    ''' Light0 is positional (w = 1) at (2000, 2000, 2000). GL takes that position in the
    ''' coordinates of the Modelview matrix current when this runs. The light has white diffuse,
    ''' ambient and specular parts.
    ''' </summary>
    Private Sub LightSetting()

        ' ライティングを有効化
        Dim light_position() As Single = New Single() {2000, 2000, 2000, 1}
        Dim MaterialSurrounding() As Single = {1.0F, 1.0F, 1.0F, 1.0F}
        Dim DiffusedLight() As Single = {1.0F, 1.0F, 1.0F, 1.0F}
        Dim SpotDiffusedLightSource() As Single = {1.0F, 1.0F, 1.0F, 1.0F}

        GL.Enable(EnableCap.Lighting)
        GL.Light(LightName.Light0, LightParameter.Position, light_position)
        GL.Light(LightName.Light0, LightParameter.Diffuse, Color.White)
        GL.Light(LightName.Light0, LightParameter.Ambient, DiffusedLight)
        GL.Light(LightName.Light0, LightParameter.Specular, SpotDiffusedLightSource)

        GL.Enable(EnableCap.Light0)

    End Sub


    ''' <summary>
    ''' Thin wrapper over CenterScale, called by both DrawObject and Map3DTo2D.
    ''' </summary>
    Private Sub Scale(Scale As Double, ScaleCenterXin As Double, ScaleCenterYin As Double)
        CenterScale(Scale, ScaleCenterXin, ScaleCenterYin)
    End Sub
    ''' <summary>
    ''' Scales about (cx, cy, 0). Fixed-function calls multiply onto the current matrix, so the last
    ''' call reaches the vertices first: a vertex is shifted by minus the centre, scaled, then
    ''' shifted back. For example, centre (10, 0) with scale 2 takes (12, 0, 0) to (2, 0, 0), then
    ''' (4, 0, 0), and finally (14, 0, 0).
    ''' </summary>
    Private Sub CenterScale(Scale As Double, ScaleCenterX As Double, ScaleCenterY As Double)
        GL.Translate(ScaleCenterX, ScaleCenterY, 0)
        GL.Scale(Scale, Scale, Scale)
        GL.Translate(-ScaleCenterX, -ScaleCenterY, 0)
    End Sub

    ''' <summary>
    ''' Pushes the view matrix from SetSight and applies each RotateScaleInfos entry in list order,
    ''' rotation about its pivot first and then scale about its centre. It then draws the model and
    ''' pops, so the next paint starts from the plain view. The second loop builds the CPU-side
    ''' matrices that Convert3DTo2D reads.
    ''' </summary>
    Private Sub DrawObject()
        '20240909
        ' Modelview行列退避
        GL.PushMatrix()

        For Each rsInfo As RotateScaleInfo In RotateScaleInfos

            If rsInfo.RotateInfo.Enable Then
                Dim rs As RotateInfo = rsInfo.RotateInfo
                ' The later GL call acts first: a vertex is shifted by minus the pivot, turned
                ' about X, then about Y, and shifted back. GL.Rotate takes degrees.
                GL.Translate(rs.AxisRotationX, rs.AxisRotationY, 0)
                GL.Rotate(rs.RotateY, 0.0, 1.0, 0.0)
                GL.Rotate(rs.RotateX, 1.0, 0.0, 0.0)
                GL.Translate(-rs.AxisRotationX, -rs.AxisRotationY, 0)
            End If

            If rsInfo.ScaleInfo.Enable Then
                Dim scl As ScaleInfo = rsInfo.ScaleInfo
                Scale(scl.Scale, scl.ScaleCenterX, scl.ScaleCenterY)
            End If

        Next

        '20230830
        ' Initialize translation and scaling matrices outside of the drawing loop
        translationMatrix = Matrix4.Identity
        inverseTranslationMatrix = Matrix4.Identity
        scalingMatrix = Matrix4.Identity

        ' For each enabled scale entry, translationMatrix picks up that entry's centre shift,
        ' scale and inverse shift, in that order of multiplication.
        For Each rsInfo As RotateScaleInfo In RotateScaleInfos
            If rsInfo.RotateInfo.Enable Then
                Dim rs As RotateInfo = rsInfo.RotateInfo
                Dim rotationX As Matrix4 = Matrix4.CreateRotationX(rs.RotateX)
                Dim rotationY As Matrix4 = Matrix4.CreateRotationY(rs.RotateY)
                modelViewMatrix *= rotationX
                modelViewMatrix *= rotationY
            End If

            If rsInfo.ScaleInfo.Enable Then
                Dim scl As ScaleInfo = rsInfo.ScaleInfo
                Dim currentScalingMatrix As Matrix4 = Matrix4.CreateScale(scl.Scale)
                Dim currentTranslationMatrix As Matrix4 = Matrix4.CreateTranslation(scl.ScaleCenterX, scl.ScaleCenterY, 0)
                Dim currentInverseTranslationMatrix As Matrix4 = Matrix4.CreateTranslation(-scl.ScaleCenterX, -scl.ScaleCenterY, 0)

                translationMatrix = translationMatrix * currentTranslationMatrix * currentScalingMatrix * currentInverseTranslationMatrix
            End If
        Next

        ' DrawAllModel runs inside the pushed matrix, so every shape picks up the stacked
        ' transforms.
        DrawAllModel()

        GL.PopMatrix()

    End Sub

    ''' <summary>
    ''' Widens the running bounds by one point in raw model coordinates, before any axis swap.
    ''' Because the bounds start at 0, a model lying between x 100 and x 500 yields a minimum of 0
    ''' and a maximum of 500.
    ''' </summary>
    Private Sub SetMaxAndMinVertex(x As Double, y As Double, z As Double)
        If x < minValueNormalizedCoordinates(0) Then minValueNormalizedCoordinates(0) = x
        If y < minValueNormalizedCoordinates(1) Then minValueNormalizedCoordinates(1) = y
        If z < minValueNormalizedCoordinates(2) Then minValueNormalizedCoordinates(2) = z
        If x > maxValueNormalizedCoordinates(0) Then maxValueNormalizedCoordinates(0) = x
        If y > maxValueNormalizedCoordinates(1) Then maxValueNormalizedCoordinates(1) = y
        If z > maxValueNormalizedCoordinates(2) Then maxValueNormalizedCoordinates(2) = z
    End Sub
    ''' <summary>
    ''' ReDim allocates fresh arrays of three zeros, so each pass starts from the origin rather than
    ''' from the previous frame's bounds.
    ''' </summary>
    Private Sub ResetMaxAndMinVertex()
        ReDim minValueNormalizedCoordinates(2)
        ReDim maxValueNormalizedCoordinates(2)
    End Sub

#Region "Shape Generate"

    ''' <summary>
    ''' Draws one segment in the given colour and width. It does not update the bounds, so lines
    ''' alone never widen the floor or the axes.
    ''' </summary>
    Public Sub glLine(poi1 As ClassFunction3D.Point3D, poi2 As ClassFunction3D.Point3D, col As Color4, Optional EdgeWidth As Single = 3.0F)

        GL.Color4(col)
        GL.LineWidth(EdgeWidth)

        GL.Begin(BeginMode.Lines)

        If OGLcommon.SafranInput.AnaType = 3 Then

            ' Z-up
            ' Y軸と高さのZ軸を入れ替え
            GL.Vertex3(poi1.X, poi1.Z, -1 * poi1.Y)
            GL.Vertex3(poi2.X, poi2.Z, -1 * poi2.Y)

        Else

            GL.Vertex3(poi1.X, poi1.Y, -1 * poi1.Z)
            GL.Vertex3(poi2.X, poi2.Y, -1 * poi2.Z)

        End If

        GL.End()

    End Sub
    ''' <summary>
    ''' Coordinate overload with the same mapping as the Point3D version. When AnaType is 3, model
    ''' (x, y, z) becomes GL (x, z, -y); otherwise it becomes (x, y, -z).
    ''' </summary>
    Public Sub glLine(x1 As Double, y1 As Double, Z1 As Double, x2 As Double, y2 As Double, Z2 As Double, col As Color4, Optional EdgeWidth As Single = 3.0F)


        GL.Color4(col)

        GL.LineWidth(EdgeWidth)

        GL.Begin(BeginMode.Lines)

        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(x1, Z1, -1 * y1)
            GL.Vertex3(x2, Z2, -1 * y2)

        Else

            GL.Vertex3(x1, y1, -1 * Z1)
            GL.Vertex3(x2, y2, -1 * Z2)

        End If

        GL.End()


    End Sub
    ''' <summary>
    ''' Never swaps axes and only negates Z. glDrawAxes calls it and applies the swap to the lengths
    ''' it passes instead.
    ''' </summary>
    Public Sub glLineFixed(x1 As Double, y1 As Double, Z1 As Double, x2 As Double, y2 As Double, Z2 As Double, col As Color4, Optional EdgeWidth As Single = 3.0F)

        GL.Color4(col)

        GL.LineWidth(EdgeWidth)

        GL.Begin(BeginMode.Lines)

        GL.Vertex3(x1, y1, -1 * Z1)
        GL.Vertex3(x2, y2, -1 * Z2)

        GL.End()


    End Sub
    ''' <summary>
    ''' Right-handed cross product. For example, (1, 0, 0) cross (0, 1, 0) gives (0, 0, 1). Parallel
    ''' inputs give the zero vector, which glCubeOne checks for.
    ''' </summary>
    Public Function CalculateCrossProduct(v1 As Vector3, v2 As Vector3) As Vector3
        Dim result As New Vector3()
        result.X = v1.Y * v2.Z - v1.Z * v2.Y
        result.Y = v1.Z * v2.X - v1.X * v2.Z
        result.Z = v1.X * v2.Y - v1.Y * v2.X
        Return result
    End Function
    ''' <summary>
    ''' Returns the angle in radians, from 0 to pi, as the arccosine of the dot product over the
    ''' product of lengths. If either vector has zero length, the result is 0 instead of a division
    ''' by zero.
    ''' </summary>
    Public Function CalculateAngleBetweenVectors(v1 As Vector3, v2 As Vector3) As Single
        Dim dotProduct As Single = Vector3.Dot(v1, v2)
        Dim lengthV1 As Single = v1.Length
        Dim lengthV2 As Single = v2.Length

        Dim angle As Single
        If (lengthV1 * lengthV2) = 0.0F Then
            angle = 0.0F
        Else
            angle = Math.Acos(dotProduct / (lengthV1 * lengthV2))
        End If

        Return angle
    End Function
    ''' <summary>
    ''' Draws a rectangular bar from Sp to Ep with a B by D section. The section is laid out in the
    ''' local YZ plane and turned onto Ep - Sp by the Rodrigues rotation that takes X to that
    ''' direction. Faces offset by plus or minus B/2 get colB, and faces at plus or minus D/2 get
    ''' colD. CoverFlag adds both end caps in colB, and black lines trace all twelve edges.
    ''' </summary>
    Public Sub glCubeOne(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, jk2 As ClassFunction3D.Point3D, jk3 As ClassFunction3D.Point3D, B As Double, D As Double, colB As Color4, colD As Color4, Optional CoverFlag As Boolean = True)

        Dim x1 As Double = Sp.X
        Dim y1 As Double = Sp.Y
        Dim z1 As Double = Sp.Z
        Dim x2 As Double = Ep.X
        Dim y2 As Double = Ep.Y
        Dim z2 As Double = Ep.Z
        Dim dx As Double = (x2 - x1)
        Dim dy As Double = (y2 - y1)
        Dim dz As Double = (z2 - z1)
        Dim length As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)
        ' v1 is the local X axis scaled to the bar length. Comparing it with the true direction v2
        ' gives the angle and axis of the turn. For example, Sp (0, 0, 0) and Ep (0, 0, 100) give
        ' the cross product (0, -10000, 0), the axis (0, -1, 0) and an angle of 90 degrees.
        Dim v1 As New Vector3(length, 0, 0) ' Example vector 1
        Dim v2 As New Vector3(dx, dy, dz) ' Example vector 2

        ' Calculate angle in radians using Math.Acos function
        Dim Deg As Single = CalculateAngleBetweenVectors(v1, v2)

        ' Calculate cross product of vectors v1 and v2
        Dim crossProduct As Vector3 = CalculateCrossProduct(v1, v2)

        ' Normalize the cross product vector to obtain the axis of rotation
        Dim axis As Vector3 = Vector3.Normalize(crossProduct)

        ' A zero cross product means the bar lies along +X or -X, or has no length. The identity
        ' matrix is kept in that case; because the section is symmetric and the corners are offset
        ' from both end points, the box still spans Sp to Ep.
        Dim isZero As Boolean = (crossProduct.Length = 0)

        ' Calculate rotation matrix components
        Dim cosTheta As Double = Math.Cos(Deg)
        Dim sinTheta As Double = Math.Sin(Deg)

        Dim rotationMatrix(2, 2) As Double
        rotationMatrix(0, 0) = 1
        rotationMatrix(0, 1) = 0
        rotationMatrix(0, 2) = 0
        rotationMatrix(1, 0) = 0
        rotationMatrix(1, 1) = 1
        rotationMatrix(1, 2) = 0
        rotationMatrix(2, 0) = 0
        rotationMatrix(2, 1) = 0
        rotationMatrix(2, 2) = 1

        If isZero = False Then

            ' Rodrigues rotation matrix for a unit axis and an angle. In the example above (axis
            ' (0, -1, 0), cos 0, sin 1), it reduces to mapping (0, v, w) to (-w, v, 0), so B runs
            ' along X and D along Y.
            rotationMatrix(0, 0) = cosTheta + Math.Pow(axis.X, 2) * (1 - cosTheta)
            rotationMatrix(0, 1) = axis.X * axis.Y * (1 - cosTheta) - axis.Z * sinTheta
            rotationMatrix(0, 2) = axis.X * axis.Z * (1 - cosTheta) + axis.Y * sinTheta

            rotationMatrix(1, 0) = axis.Y * axis.X * (1 - cosTheta) + axis.Z * sinTheta
            rotationMatrix(1, 1) = cosTheta + Math.Pow(axis.Y, 2) * (1 - cosTheta)
            rotationMatrix(1, 2) = axis.Y * axis.Z * (1 - cosTheta) - axis.X * sinTheta

            rotationMatrix(2, 0) = axis.Z * axis.X * (1 - cosTheta) - axis.Y * sinTheta
            rotationMatrix(2, 1) = axis.Z * axis.Y * (1 - cosTheta) + axis.X * sinTheta
            rotationMatrix(2, 2) = cosTheta + Math.Pow(axis.Z, 2) * (1 - cosTheta)

        End If

        ' W2 is the offset on local Z and W3 the offset on local Y.
        Dim W2 As Double = B / 2
        Dim W3 As Double = D / 2

        Dim tupleList(3) As Tuple(Of Double, Double, Double)
        Dim tupleListB(3) As Tuple(Of Double, Double, Double)

        ' Corners go round the section as (+D/2, +B/2), (-D/2, +B/2), (-D/2, -B/2), (+D/2, -B/2),
        ' so consecutive corners share an edge. For example, B 50 and D 100 with the rotation
        ' above place corner 0 at (-25, 50, 0) from each end point.
        For n = 0 To 3

            Dim u0 As Double = 0
            Dim v0 As Double = 0
            Dim w0 As Double = 0
            If n = 0 Then
                v0 = W3
                w0 = W2

            ElseIf n = 1 Then
                v0 = -W3
                w0 = W2
            ElseIf n = 2 Then
                v0 = -W3
                w0 = -W2
            ElseIf n = 3 Then
                v0 = W3
                w0 = -W2
            End If
            ' Create a 3x1 vector
            Dim vector(2, 0) As Double

            vector(0, 0) = u0
            vector(1, 0) = v0
            vector(2, 0) = w0

            ' Apply matrix rotation
            vector = MultiplyMatrices(rotationMatrix, vector)

            ' The same rotated offset is added at both ends, so the far section is a parallel copy
            ' of the near one.
            Dim tuple As Tuple(Of Double, Double, Double) = New Tuple(Of Double, Double, Double)(x1 + vector(0, 0), y1 + vector(1, 0), z1 + vector(2, 0))
            tupleList(n) = tuple

            Dim tupleB As Tuple(Of Double, Double, Double) = New Tuple(Of Double, Double, Double)(x2 + vector(0, 0), y2 + vector(1, 0), z2 + vector(2, 0))
            tupleListB(n) = tupleB

        Next
        ' The arrays run from 0 to 4 and are used from index 1, so corner n of the loop above
        ' becomes index n + 1 here.
        Dim Poi(4) As ClassFunction3D.Point3D
        Dim poiB(4) As ClassFunction3D.Point3D
        For n = 1 To 4
            Poi(n) = New ClassFunction3D.Point3D(tupleList(n - 1).Item1, tupleList(n - 1).Item2, tupleList(n - 1).Item3)
            poiB(n) = New ClassFunction3D.Point3D(tupleListB(n - 1).Item1, tupleListB(n - 1).Item2, tupleListB(n - 1).Item3)
        Next
        '20240914
        glPolygon(Poi(1), poiB(1), poiB(2), Poi(2), colB)
        glPolygon(Poi(2), poiB(2), poiB(3), Poi(3), colD)
        glPolygon(Poi(3), poiB(3), poiB(4), Poi(4), colB)
        glPolygon(Poi(4), poiB(4), poiB(1), Poi(1), colD)
        If CoverFlag = True Then
            '20240914
            glPolygon(Poi(1), Poi(2), Poi(3), Poi(4), colB)
            ' The far cap lists its corners as 1, 4, 3, 2 against 1, 2, 3, 4 for the near cap, so
            ' the two caps wind in opposite directions when seen along the bar.
            glPolygon(poiB(1), poiB(4), poiB(3), poiB(2), colB)
        End If

        ' The four long edges are drawn first, then a ring of four edges at each end. The Else
        ' branch closes each ring from corner 4 back to corner 1.
        For n = 1 To 4
            glLine(Poi(n), poiB(n), Color4.Black)
        Next

        For n = 1 To 4
            If n < 4 Then
                glLine(Poi(n), Poi(n + 1), Color4.Black)
                glLine(poiB(n), poiB(n + 1), Color4.Black)
            Else
                glLine(Poi(n), Poi(1), Color4.Black)
                glLine(poiB(n), poiB(1), Color4.Black)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Plain row-by-column product. B must have at least as many rows as A has columns. Here a 3 by
    ''' 3 rotation times a 3 by 1 column gives the rotated 3 by 1 corner offset.
    ''' </summary>
    Private Function MultiplyMatrices(A As Double(,), B As Double(,)) As Double(,)
        ' Perform matrix multiplication
        Dim rowsA As Integer = A.GetLength(0)
        Dim colsA As Integer = A.GetLength(1)
        Dim colsB As Integer = B.GetLength(1)

        Dim result As Double(,) = New Double(rowsA - 1, colsB - 1) {}

        For i As Integer = 0 To rowsA - 1
            For j As Integer = 0 To colsB - 1
                result(i, j) = 0
                For k As Integer = 0 To colsA - 1
                    result(i, j) += A(i, k) * B(k, j)
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds all four raw corners to the running bounds before drawing, then emits them with the
    ''' same axis mapping as glLine. GL polygon mode expects a flat, convex outline, which the
    ''' rectangles built by the shape helpers provide.
    ''' </summary>
    Public Sub glPolygon(p1 As ClassFunction3D.Point3D, p2 As ClassFunction3D.Point3D, p3 As ClassFunction3D.Point3D, p4 As ClassFunction3D.Point3D, col As Color4)

        GL.Color4(col)
        SetMaxAndMinVertex(p1.X, p1.Y, p1.Z)
        SetMaxAndMinVertex(p2.X, p2.Y, p2.Z)
        SetMaxAndMinVertex(p3.X, p3.Y, p3.Z)
        SetMaxAndMinVertex(p4.X, p4.Y, p4.Z)

        GL.Begin(BeginMode.Polygon)

        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(p1.X, p1.Z, -1 * p1.Y)
            GL.Vertex3(p2.X, p2.Z, -1 * p2.Y)
            GL.Vertex3(p3.X, p3.Z, -1 * p3.Y)
            GL.Vertex3(p4.X, p4.Z, -1 * p4.Y)

        Else
            GL.Vertex3(p1.X, p1.Y, -1 * p1.Z)
            GL.Vertex3(p2.X, p2.Y, -1 * p2.Z)
            GL.Vertex3(p3.X, p3.Y, -1 * p3.Z)
            GL.Vertex3(p4.X, p4.Y, -1 * p4.Z)

        End If

        GL.End()

    End Sub
    ''' <summary>
    ''' No axis swap and no bounds update. DrawHplane passes points already in GL axis order with
    ''' the height in Y, so only Z is negated.
    ''' </summary>
    Public Sub glPolygonFixed(p1 As ClassFunction3D.Point3D, p2 As ClassFunction3D.Point3D, p3 As ClassFunction3D.Point3D, p4 As ClassFunction3D.Point3D, col As Color4)

        GL.Color4(col)

        GL.Begin(BeginMode.Polygon)

        GL.Vertex3(p1.X, p1.Y, -1 * p1.Z)
        GL.Vertex3(p2.X, p2.Y, -1 * p2.Z)
        GL.Vertex3(p3.X, p3.Y, -1 * p3.Z)
        GL.Vertex3(p4.X, p4.Y, -1 * p4.Z)

        GL.End()

    End Sub

    ''' <summary>
    ''' Builds an H section from three glCubeOne bars: two flanges offset by plus or minus (H/2 -
    ''' Tf/2) and a web of depth H - 2Tf - Akisun between them. Deg only chooses between two
    ''' layouts. At 0, the flanges are offset along Y_vector; any other value offsets them along the
    ''' Z axis and swaps the width and height passed on. For example, H 200 and Tf 12 give flange
    ''' centres at plus or minus 94, outer faces at plus or minus 100, and a web of 176.
    ''' </summary>
    Public Sub glSteel_H(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, H As Double, B As Double, Tw As Double, Tf As Double, Deg As Double, Frcol As Color4, WebCol As Color4)

        Dim beta As Double = Math.PI / 2
        Dim A As ClassFunction3D.Point3D
        Dim B2 As ClassFunction3D.Point3D
        Dim width As Double
        Dim height As Double
        Dim jk As ClassFunction3D.Point3D = (Ep - Sp).Normalize()
        Dim jk2 As ClassFunction3D.Point3D
        Dim jk3 As ClassFunction3D.Point3D
        Dim Z_vector As New ClassFunction3D.Point3D(0, 0, 1)
        Dim Y_vector As ClassFunction3D.Point3D = jk.Rotate(Z_vector, beta)
        Dim CtoU As Double = H / 2 - Tf / 2
        Dim CtoS As Double = H / 2

        If Deg = 0 Then

            jk2 = Y_vector
            jk3 = Z_vector

            A = Sp + Y_vector * CtoU
            B2 = Ep + Y_vector * CtoU
            width = B
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp - Y_vector * CtoU
            B2 = Ep - Y_vector * CtoU
            width = B
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp
            B2 = Ep
            width = Tw
            height = H - Tf * 2 - Akisun
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        Else
            jk2 = Y_vector
            jk3 = Z_vector

            A = Sp + Z_vector * CtoU
            B2 = Ep + Z_vector * CtoU
            width = Tf
            height = B
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp - Z_vector * CtoU
            B2 = Ep - Z_vector * CtoU
            width = Tf
            height = B
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp
            B2 = Ep
            width = H - Tf * 2 - Akisun
            height = Tw
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        End If


    End Sub

    ''' <summary>
    ''' Box section from four bars. The top and bottom plates sit at plus or minus (H/2 - Tf/2) with
    ''' width B - 2Tw - Akisun, so they fit between the sides. The side plates, Tw thick and H high,
    ''' sit at plus or minus (B/2 - Tw/2). For example, H 200, B 100, Tw 6 and Tf 9 give plates at
    ''' plus or minus 95.5 with width 88, and sides at plus or minus 47. As in glSteel_H, a non-zero
    ''' Deg swaps the offset directions and the size pairs.
    ''' </summary>
    Public Sub glSteel_B(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, H As Double, B As Double, Tw As Double, Tf As Double, Deg As Double, FrCol As Color4, WebCol As Color4)

        Dim beta As Double = Math.PI / 2
        Dim A As ClassFunction3D.Point3D
        Dim B2 As ClassFunction3D.Point3D
        Dim width As Double
        Dim height As Double
        Dim jk As ClassFunction3D.Point3D = (Ep - Sp).Normalize()
        Dim jk2 As ClassFunction3D.Point3D
        Dim jk3 As ClassFunction3D.Point3D
        Dim Z_vector As New ClassFunction3D.Point3D(0, 0, 1)
        Dim Y_vector As ClassFunction3D.Point3D = jk.Rotate(Z_vector, beta)
        Dim CtoU As Double = H / 2 - Tf / 2
        Dim CtoV As Double = B / 2 - Tw / 2

        If Deg = 0 Then
            jk2 = Y_vector
            jk3 = Z_vector

            A = Sp + Y_vector * CtoU
            B2 = Ep + Y_vector * CtoU
            width = B - Tw * 2 - Akisun
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, FrCol, FrCol)

            A = Sp - Y_vector * CtoU
            B2 = Ep - Y_vector * CtoU
            width = B - Tw * 2 - Akisun
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, FrCol, FrCol)

            A = Sp + Z_vector * CtoV
            B2 = Ep + Z_vector * CtoV
            width = Tw
            height = H
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

            A = Sp - Z_vector * CtoV
            B2 = Ep - Z_vector * CtoV
            width = Tw
            height = H
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        Else

            jk2 = Y_vector
            jk3 = Z_vector
            A = Sp + Z_vector * CtoU
            B2 = Ep + Z_vector * CtoU
            width = Tf
            height = B - Tw * 2 - Akisun
            glCubeOne(A, B2, jk2, jk3, width, height, FrCol, FrCol)

            A = Sp - Z_vector * CtoU
            B2 = Ep - Z_vector * CtoU
            width = Tf
            height = B - Tw * 2 - Akisun
            glCubeOne(A, B2, jk2, jk3, width, height, FrCol, FrCol)

            A = Sp + Y_vector * CtoV
            B2 = Ep + Y_vector * CtoV
            width = H
            height = Tw
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

            A = Sp - Y_vector * CtoV
            B2 = Ep - Y_vector * CtoV
            width = H
            height = Tw
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        End If

    End Sub


    ''' <summary>
    ''' Draws a tube with outer radius D/2 and inner radius D/2 - tw as 18 wedges of 20 degrees
    ''' each. Each wedge gets an outer face, an inner face and two radial faces along the length,
    ''' plus both end faces and black end outlines. For example, D 100 and tw 5 give radii of 50 and
    ''' 45.
    ''' </summary>
    Public Sub glSteel_P(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, D As Double, tw As Double, col As Color4)

        Dim ii As Integer
        Dim theta As Double
        Dim phi As Double
        Dim Poi(4) As ClassFunction3D.Point3D
        Dim Poi2(4) As ClassFunction3D.Point3D
        Dim Bv As Double = Math.PI / 2
        Dim u As ClassFunction3D.Point3D = (Ep - Sp).Normalize()
        Dim w As New ClassFunction3D.Point3D(0, 0, 1)
        Dim v As ClassFunction3D.Point3D = u.Rotate(w, Bv)
        Dim RaiS As Double = D / 2
        Dim RaiU As Double = D / 2 - tw
        Dim VecS(18) As ClassFunction3D.Point3D
        Dim VecU(18) As ClassFunction3D.Point3D
        Dim VecSE(18) As ClassFunction3D.Point3D
        Dim VecUE(18) As ClassFunction3D.Point3D

        Dim VecRaiS As ClassFunction3D.Point3D = v * RaiS
        Dim VecRaiU As ClassFunction3D.Point3D = v * RaiU

        ' Only two extreme points are recorded here: the start minus the radius offset and the end
        ' plus it. The polygons below add every ring corner to the bounds as well.
        SetMaxAndMinVertex(Sp.X - VecRaiS.X, Sp.Y - VecRaiS.Y, Sp.Z - VecRaiS.Z)
        SetMaxAndMinVertex(Ep.X + VecRaiS.X, Ep.Y + VecRaiS.Y, Ep.Z + VecRaiS.Z)

        theta = 0.0
        ' Computes nineteen points at 0, 20, up to 360 degrees. The last point repeats the first
        ' angle, so wedge 17 closes the ring against point 18.
        For k = 0 To 18

            phi = Math.PI * theta / 180.0
            VecS(k) = Sp + VecRaiS.Rotate(u, phi)
            VecU(k) = Sp + VecRaiU.Rotate(u, phi)
            VecSE(k) = Ep + VecRaiS.Rotate(u, phi)
            VecUE(k) = Ep + VecRaiU.Rotate(u, phi)
            theta += 20.0

        Next


        For k = 0 To 17
            ' Corners 1 and 2 lie on the outer circle at steps k and k+1, and corners 3 and 4 on
            ' the inner circle. The first four quads are therefore the outer face, the radial face
            ' at k+1, the inner face and the radial face at k.
            Poi(1) = VecS(k)
            Poi(2) = VecS(k + 1)
            Poi(3) = VecU(k + 1)
            Poi(4) = VecU(k)

            Poi2(1) = VecSE(k)
            Poi2(2) = VecSE(k + 1)
            Poi2(3) = VecUE(k + 1)
            Poi2(4) = VecUE(k)
            glPolygon(Poi(1), Poi2(1), Poi2(2), Poi(2), col)
            glPolygon(Poi(2), Poi2(2), Poi2(3), Poi(3), col)
            glPolygon(Poi(3), Poi2(3), Poi2(4), Poi(4), col)
            glPolygon(Poi(4), Poi2(4), Poi2(1), Poi(1), col)
            glPolygon(Poi(1), Poi(2), Poi(3), Poi(4), col)
            glPolygon(Poi2(1), Poi2(4), Poi2(3), Poi2(2), col)
            For ii = 1 To 4
                If ii < 4 Then
                    glLine(Poi(ii), Poi(ii + 1), Color4.Black)
                    glLine(Poi2(ii), Poi2(ii + 1), Color4.Black)
                Else
                    glLine(Poi(ii), Poi(1), Color4.Black)
                    glLine(Poi2(ii), Poi2(1), Color4.Black)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Draws two flanges and one web with glCubeOne, all shifted from the member line by multiples
    ''' of Tw. With Deg 0, the flanges sit at plus or minus (H/2 - Tf/2) along Y_vector and +2Tw
    ''' along Z, with width B - Tw and thickness Tf; the Tw by H web sits at -(B/2 - 2Tw) along Z.
    ''' For example, H 100, B 50, Tw 5 and Tf 7 give flanges at plus or minus 46.5 and +10 with
    ''' width 45, and the web at -15. A non-zero Deg uses the other axis pair.
    ''' </summary>
    Public Sub glSteel_M(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, H As Double, B As Double, Tw As Double, Tf As Double, Deg As Double, Frcol As Color4, WebCol As Color4)

        Dim beta As Double = Math.PI / 2
        Dim A As ClassFunction3D.Point3D
        Dim B2 As ClassFunction3D.Point3D
        Dim width As Double
        Dim height As Double
        Dim jk As ClassFunction3D.Point3D = (Ep - Sp).Normalize()
        Dim jk2 As ClassFunction3D.Point3D
        Dim jk3 As ClassFunction3D.Point3D
        Dim Z_vector As New ClassFunction3D.Point3D(0, 0, 1)
        ' Reversing Sp and Ep reverses jk, and with it Y_vector. The flip below picks the same
        ' side for both end orders whenever Y_vector has a non-zero X or Y part.
        Dim Y_vector As ClassFunction3D.Point3D = jk.Rotate(Z_vector, beta)

        ' 20230613　追加　XY平面を見た場面で、Ｙ>=0　になるようにする
        If Y_vector.Y < 0 Then
            Y_vector = jk.Rotate(Z_vector, -beta)
        ElseIf Y_vector.Y = 0 And Y_vector.X < 0 Then
            Y_vector = jk.Rotate(Z_vector, -beta)
        End If

        Dim CtoU As Double = H / 2 - Tf / 2

        If Deg = 0 Then
            jk2 = Y_vector
            jk3 = Z_vector

            A = Sp + Y_vector * CtoU + Z_vector * Tw * 2
            B2 = Ep + Y_vector * CtoU + Z_vector * Tw * 2
            width = B - Tw
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp - Y_vector * CtoU + Z_vector * Tw * 2
            B2 = Ep - Y_vector * CtoU + Z_vector * Tw * 2
            width = B - Tw
            height = Tf
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp - Z_vector * (B / 2 - Tw * 2)
            B2 = Ep - Z_vector * (B / 2 - Tw * 2)
            width = Tw
            height = H
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        Else
            jk2 = Y_vector
            jk3 = Z_vector

            A = Sp + Z_vector * CtoU - Y_vector * Tw * 2
            B2 = Ep + Z_vector * CtoU - Y_vector * Tw * 2
            width = Tf
            height = B - Tw
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp - Z_vector * CtoU - Y_vector * Tw * 2
            B2 = Ep - Z_vector * CtoU - Y_vector * Tw * 2
            width = Tf
            height = B - Tw
            glCubeOne(A, B2, jk2, jk3, width, height, Frcol, Frcol)

            A = Sp + Y_vector * (B / 2 - Tw * 2)
            B2 = Ep + Y_vector * (B / 2 - Tw * 2)
            width = H
            height = Tw
            glCubeOne(A, B2, jk2, jk3, width, height, WebCol, WebCol)

        End If

    End Sub

    ''' <summary>
    ''' Draws a two-leg section. With Deg 0, the first leg (B - Tw by Tw) sits at CtoU along
    ''' Y_vector, shifted +2Tw on Z and -2Tw on Y. The second leg (Tw by A) sits at -B/2 + 2Tw on Z
    ''' and -2Tw on Y. For example, A 60, B 40 and Tw 5 give CtoU 27.5, the first leg at Y 17.5 and
    ''' Z 10, and the second at Z -10 and Y -10.
    ''' </summary>
    Public Sub glSteel_Y(Sp As ClassFunction3D.Point3D, Ep As ClassFunction3D.Point3D, A As Double, B As Double, Tw As Double, R1 As Double, Deg As Double, Frcol As Color4, WebCol As Color4)

        Dim beta As Double = Math.PI / 2
        Dim A2 As ClassFunction3D.Point3D
        Dim B2 As ClassFunction3D.Point3D
        Dim width As Double
        Dim height As Double
        Dim jk As ClassFunction3D.Point3D = (Ep - Sp).Normalize()
        Dim jk2 As ClassFunction3D.Point3D
        Dim jk3 As ClassFunction3D.Point3D
        Dim Z_vector As New ClassFunction3D.Point3D(0, 0, 1)
        Dim Y_vector As ClassFunction3D.Point3D = jk.Rotate(Z_vector, beta)

        ' 20230613　追加　XY平面を見た場面で、Ｙ>=0　になるようにする
        If Y_vector.Y < 0 Then
            Y_vector = jk.Rotate(Z_vector, -beta)
        ElseIf Y_vector.Y = 0 And Y_vector.X < 0 Then
            Y_vector = jk.Rotate(Z_vector, -beta)
        End If

        ' A >= B になるように入れ替え
        Dim tmp As Double
        ' For example, A 40 and B 60 become A 60 and B 40, so CtoU below always uses the longer
        ' side.
        If A < B Then
            tmp = A
            A = B
            B = tmp
        End If

        Dim CtoU As Double = A / 2 - Tw / 2

        If Deg = 0 Then
            jk2 = Y_vector
            jk3 = Z_vector
            A2 = Sp + Y_vector * CtoU + Z_vector * Tw * 2 - Y_vector * Tw * 2
            B2 = Ep + Y_vector * CtoU + Z_vector * Tw * 2 - Y_vector * Tw * 2
            width = B - Tw
            height = Tw
            glCubeOne(A2, B2, jk2, jk3, width, height, Frcol, Frcol)

            A2 = Sp - Z_vector * (B / 2) + Z_vector * Tw * 2 - Y_vector * Tw * 2
            B2 = Ep - Z_vector * (B / 2) + Z_vector * Tw * 2 - Y_vector * Tw * 2
            width = Tw
            height = A
            glCubeOne(A2, B2, jk2, jk3, width, height, WebCol, WebCol)

        Else
            jk2 = Y_vector
            jk3 = Z_vector

            A2 = Sp + Z_vector * CtoU + Y_vector * Tw * 2 - Z_vector * Tw * 2
            B2 = Ep + Z_vector * CtoU + Y_vector * Tw * 2 - Z_vector * Tw * 2
            width = Tw
            height = B - Tw
            glCubeOne(A2, B2, jk2, jk3, width, height, Frcol, Frcol)


            A2 = Sp + Y_vector * (B / 2) + Y_vector * Tw * 2 - Z_vector * Tw * 2
            B2 = Ep + Y_vector * (B / 2) + Y_vector * Tw * 2 - Z_vector * Tw * 2
            width = A
            height = Tw
            glCubeOne(A2, B2, jk2, jk3, width, height, WebCol, WebCol)

        End If

    End Sub
#End Region

    ''' <summary>
    ''' Draws three lines from the origin, X in red and Y and Z in dark blue, each reaching 1000
    ''' units past the largest bound of its axis in the current pass. glLineFixed never swaps, so
    ''' the AnaType 3 swap is applied here to the lengths. For example, bound maxima (2000, 500,
    ''' 300) without the swap end the lines at x 3000, y 1500 and GL z -1300. Bounds never fall
    ''' below 0, so each line is at least 1000 long.
    ''' </summary>
    Public Sub glDrawAxes()


        Dim R As Color4 = Color4.Red
        Dim R2 As Color4 = Color4.DarkBlue
        Dim x As Double
        Dim y As Double
        Dim z As Double
        x = maxValueNormalizedCoordinates(0)

        ' ZUPの場合、軸の方向をY,Zに入れ替える。　20231109
        If OGLcommon.SafranInput.AnaType = 3 Then

            y = maxValueNormalizedCoordinates(2)
            z = maxValueNormalizedCoordinates(1)

        Else

            y = maxValueNormalizedCoordinates(1)
            z = maxValueNormalizedCoordinates(2)

        End If


        glLineFixed(0, 0, 0, x + 1000, 0, 0, R)
        glLineFixed(0, 0, 0, 0, y + 1000, 0, R2)
        glLineFixed(0, 0, 0, 0, 0, z + 1000, R2)

    End Sub


    ''' <summary>
    ''' Uploads a bitmap as a new mipmapped texture and appends its name to Textures. GDI+ stores
    ''' 24-bit RGB as blue, green, red per pixel with rows padded to 4 bytes, which matches the Bgr
    ''' source format and the default GL unpack alignment. GenerateMipmap supplies the levels that
    ''' the default minification filter samples.
    ''' </summary>
    Private Sub CreateTexture(bmp As Bitmap)
        GL.Enable(EnableCap.Texture2D)

        Dim i As Integer
        GL.GenTextures(1, i)
        Textures.Add(i)
        GL.BindTexture(TextureTarget.Texture2D, i)

        Dim bmpdata As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format24bppRgb)

        GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgb, bmpdata.Width, bmpdata.Height, 0, OpenTK.Graphics.OpenGL.PixelFormat.Bgr, PixelType.UnsignedByte, bmpdata.Scan0)

        bmp.UnlockBits(bmpdata)

        GL.GenerateMipmap(GenerateMipmapTarget.Texture2D)

    End Sub

    ''' <summary>
    ''' Draws str on a textured quad in the plane through (x, y, z) parallel to XY, using the Text
    ''' bitmap resource as the canvas. The quad is 60 units high and 6 times FontSize units wide per
    ''' character. For example, "ABC" at FontSize 10 gives 180 by 60.
    ''' </summary>
    Public Sub DrawText_old(x As Double, y As Double, z As Double, str As String, FontSize As Integer)

        Dim vec As New OpenTK.Vector3(EyeX, EyeY, EyeZ)
        Dim txt2 As OpenTK.Vector3 = OpenTK.Vector3.Normalize(vec)

        If txt2.X <> 0 Then
            Debugger.Break()
        End If

        Textures.Clear()

        ' 文字列をテクスチャに描画する
        Dim bmp As Bitmap = My.Resources.Text
        Dim graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
        Dim font As New Font("Meiryo UI", FontSize)

        graphics.DrawString(str, font, Brushes.Red, 0, 0)

        font.Dispose()
        graphics.Dispose()

        Call CreateTexture(bmp) ' 作成したテクスチャをメモリにのせる


        Dim SPreRate As Double = 1.0 / 10.0
        Dim EPreRate As Double = 1.0 / 10.0
        Dim w As Double = 60 * Len(str) * FontSize / 10
        Dim h As Double = 60

        Dim P0 As New ClassFunction3D.Point3D
        Dim P1 As New ClassFunction3D.Point3D
        Dim P2 As New ClassFunction3D.Point3D
        Dim P3 As New ClassFunction3D.Point3D

        P0.X = x
        P0.Y = y
        P0.Z = z

        P1.X = x + w
        P1.Y = y
        P1.Z = z

        P2.X = x + w
        P2.Y = y + h
        P2.Z = z

        P3.X = x
        P3.Y = y + h
        P3.Z = z

        GL.Material(MaterialFace.FrontAndBack, MaterialParameter.Ambient, Color.White)

        GL.Color4(Color.LightPink)

        GL.BindTexture(TextureTarget.Texture2D, Textures(0))
        ' The strip order P2, P3, P1, P0 forms the triangles P2-P3-P1 and P3-P1-P0, which together
        ' cover the rectangle.
        GL.Begin(BeginMode.TriangleStrip)

        GL.TexCoord2(0, 0)
        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(P2.X, P2.Z, -1 * P2.Y)

        Else
            GL.Vertex3(P2.X, P2.Y, -1 * P2.Z)
        End If

        GL.TexCoord2(1, 0)
        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(P3.X, P3.Z, -1 * P3.Y)

        Else

            GL.Vertex3(P3.X, P3.Y, -1 * P3.Z)
        End If

        GL.TexCoord2(0, 1)
        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(P1.X, P1.Z, -1 * P1.Y)

        Else

            GL.Vertex3(P1.X, P1.Y, -1 * P1.Z)

        End If

        GL.TexCoord2(1, 1)
        If OGLcommon.SafranInput.AnaType = 3 Then

            GL.Vertex3(P0.X, P0.Z, -1 * P0.Y)

        Else

            GL.Vertex3(P0.X, P0.Y, -1 * P0.Z)

        End If

        GL.End()


    End Sub

    ''' <summary>
    ''' Same steps as CreateTextTexture, without the console output.
    ''' </summary>
    Private Function CreateTextTexture_A(text As String, font As Font, textColor As Color, ByRef width As Integer, ByRef height As Integer) As Integer
        ' Create a bitmap with the text
        Dim tempBitmap As New Bitmap(1, 1)
        Dim tempGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tempBitmap)
        Dim textSize As SizeF = tempGraphics.MeasureString(text, font)
        width = CInt(textSize.Width)
        height = CInt(textSize.Height)
        Dim bitmap As New Bitmap(tempBitmap, New Size(width, height))
        Dim graphics As System.Drawing.Graphics = Graphics.FromImage(bitmap)
        graphics.Clear(Color.Transparent) ' Clear the background to transparent
        graphics.DrawString(text, font, New SolidBrush(textColor), PointF.Empty)

        ' Generate a new texture
        Dim textureId As Integer
        GL.GenTextures(1, textureId)
        GL.BindTexture(TextureTarget.Texture2D, textureId)
        Dim bitmapData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)

        ' Upload the bitmap as a texture
        GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgba, width, height, 0, OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte, bitmapData.Scan0)

        bitmap.UnlockBits(bitmapData)

        'Set texture parameters
        GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMinFilter, CInt(TextureMinFilter.Linear))
        GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, CInt(TextureMagFilter.Linear))

        OGLmain.PictureBox1.Width = width
        OGLmain.PictureBox1.Height = height
        OGLmain.PictureBox1.Image = bitmap

        Return textureId
    End Function

    ' 20230830
    Private Sub DrawText_A(x As Single, y As Single, z As Single, Text As String)

        ' The measured text size in pixels becomes the quad size in model units. For example, a
        ' label measuring 120 by 40 pixels spans 120 by 40 units from (x, y, z).
        Dim width As Integer
        Dim height As Integer

        Dim font As New Font("Meiryo UI", 24)
        Dim color As Color = Color.Red
        ' Create the text texture
        Dim textTexture As Integer = CreateTextTexture(Text, font, color, width, height)

        ' Texturing is switched on only around this quad and off again after it, so geometry drawn
        ' later is untextured.
        GL.Enable(EnableCap.Texture2D)
        GL.BindTexture(TextureTarget.Texture2D, textTexture)

        GL.Begin(PrimitiveType.Quads)

        If True Then

            Dim P0 As New ClassFunction3D.Point3D
            Dim P1 As New ClassFunction3D.Point3D
            Dim P2 As New ClassFunction3D.Point3D
            Dim P3 As New ClassFunction3D.Point3D

            P0.X = x
            P0.Y = y
            P0.Z = z

            P1.X = x + width
            P1.Y = y
            P1.Z = z

            P2.X = x + width
            P2.Y = y + height
            P2.Z = z

            P3.X = x
            P3.Y = y + height
            P3.Z = z

            GL.TexCoord2(0, 0)
            If OGLcommon.SafranInput.AnaType = 3 Then
                GL.Vertex3(P2.X, P2.Z, -1 * P2.Y)
            Else
                GL.Vertex3(P2.X, P2.Y, -1 * P2.Z)
            End If

            GL.TexCoord2(1, 0)
            If OGLcommon.SafranInput.AnaType = 3 Then

                GL.Vertex3(P3.X, P3.Z, -1 * P3.Y)
            Else
                GL.Vertex3(P3.X, P3.Y, -1 * P3.Z)

            End If

            GL.TexCoord2(0, 1)
            If OGLcommon.SafranInput.AnaType = 3 Then
                GL.Vertex3(P1.X, P1.Z, -1 * P1.Y)

            Else

                GL.Vertex3(P1.X, P1.Y, -1 * P1.Z)
            End If

            GL.TexCoord2(1, 1)
            If OGLcommon.SafranInput.AnaType = 3 Then

                GL.Vertex3(P0.X, P0.Z, -1 * P0.Y)
            Else

                GL.Vertex3(P0.X, P0.Y, -1 * P0.Z)

            End If

        End If

        GL.End()

        GL.Disable(EnableCap.Texture2D)


    End Sub

    ''' <summary>
    ''' Measures the text on a 1 by 1 scratch bitmap, draws it on a transparent bitmap of that size,
    ''' uploads it as an RGBA texture and returns the texture name. The ByRef width and height
    ''' receive the size rounded by CInt; a size that rounds to 0 makes the Bitmap constructor
    ''' throw. The bitmap is also shown in OGLmain.PictureBox1.
    ''' </summary>
    Private Function CreateTextTexture(text As String, font As Font, textColor As Color, ByRef width As Integer, ByRef height As Integer) As Integer
        ' Create a bitmap with the text
        Dim tempBitmap As New Bitmap(1, 1)
        Dim tempGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tempBitmap)
        Dim textSize As SizeF = tempGraphics.MeasureString(text, font)
        width = CInt(textSize.Width)
        height = CInt(textSize.Height)
        Console.WriteLine($"テキストサイズ: Width = {width}, Height = {height}")

        Dim bitmap As New Bitmap(tempBitmap, New Size(width, height))
        Dim graphics As System.Drawing.Graphics = Graphics.FromImage(bitmap)
        graphics.Clear(Color.Transparent) ' Clear the background to transparent
        graphics.DrawString(text, font, New SolidBrush(textColor), PointF.Empty)

        ' Generate a new texture
        Dim textureId As Integer
        GL.GenTextures(1, textureId)
        GL.BindTexture(TextureTarget.Texture2D, textureId)
        ' Format32bppArgb is stored in memory as blue, green, red, alpha, which matches the Bgra
        ' source format given to TexImage2D.
        Dim bitmapData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)

        ' Upload the bitmap as a texture
        GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgba, width, height, 0, OpenTK.Graphics.OpenGL.PixelFormat.Bgra, PixelType.UnsignedByte, bitmapData.Scan0)

        bitmap.UnlockBits(bitmapData)

        ' Set texture parameters
        GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMinFilter, CInt(TextureMinFilter.Linear))
        GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, CInt(TextureMagFilter.Linear))

        OGLmain.PictureBox1.Width = width
        OGLmain.PictureBox1.Height = height
        OGLmain.PictureBox1.Image = bitmap

        Return textureId
    End Function
    ''' <summary>
    ''' Draws the text quad with framebuffer fb bound and a viewport of the text size. It then
    ''' unbinds the texture, returns to framebuffer 0 (the control's own buffer) and clears that
    ''' buffer.
    ''' </summary>
    Private Sub DrawText_B(x As Single, y As Single, z As Single, Text As String)

        Dim width As Integer
        Dim height As Integer

        Dim font As New Font("Meiryo UI", 24)
        Dim color As Color = Color.Red
        ' Create the text texture
        Dim textTexture As Integer = CreateTextTexture(Text, font, color, width, height)

        GL.Viewport(0, 0, width, height)
        ' Bind the framebuffer
        GL.BindFramebuffer(FramebufferTarget.Framebuffer, fb)
        GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit)
        GL.BindTexture(TextureTarget.Texture2D, textTexture)
        GL.Enable(EnableCap.Texture2D)

        GL.Begin(PrimitiveType.TriangleFan)

        If True Then

            Dim P0 As New ClassFunction3D.Point3D
            Dim P1 As New ClassFunction3D.Point3D
            Dim P2 As New ClassFunction3D.Point3D
            Dim P3 As New ClassFunction3D.Point3D

            P0.X = x
            P0.Y = y
            P0.Z = z

            P1.X = x + width
            P1.Y = y
            P1.Z = z

            P2.X = x + width
            P2.Y = y + height
            P2.Z = z

            P3.X = x
            P3.Y = y + height
            P3.Z = z

            GL.TexCoord2(0, 0)
            If OGLcommon.SafranInput.AnaType = 3 Then
                GL.Vertex3(P2.X, P2.Z, -1 * P2.Y)
            Else
                GL.Vertex3(P2.X, P2.Y, -1 * P2.Z)
            End If

            GL.TexCoord2(1, 0)
            If OGLcommon.SafranInput.AnaType = 3 Then

                GL.Vertex3(P3.X, P3.Z, -1 * P3.Y)
            Else
                GL.Vertex3(P3.X, P3.Y, -1 * P3.Z)

            End If

            GL.TexCoord2(0, 1)
            If OGLcommon.SafranInput.AnaType = 3 Then
                GL.Vertex3(P1.X, P1.Z, -1 * P1.Y)

            Else

                GL.Vertex3(P1.X, P1.Y, -1 * P1.Z)
            End If

            GL.TexCoord2(1, 1)
            If OGLcommon.SafranInput.AnaType = 3 Then

                GL.Vertex3(P0.X, P0.Z, -1 * P0.Y)
            Else

                GL.Vertex3(P0.X, P0.Y, -1 * P0.Z)

            End If

        End If

        GL.End()

        GL.Disable(EnableCap.Texture2D)
        GL.BindTexture(TextureTarget.Texture2D, 0)
        GL.BindFramebuffer(FramebufferTarget.Framebuffer, 0)
        GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit)
    End Sub


    ''' <summary>
    ''' Shows the text over the GL view with OGLmain.PictureBox1 instead of drawing it in GL.
    ''' Convert3DTo2D projects the 3D point to control pixels, the text is rendered to a bitmap, and
    ''' the picture box is moved so its top-left corner sits on that pixel.
    ''' </summary>
    Private Sub DrawText(x1 As Single, y1 As Single, z1 As Single, Text As String)

        ' Create a Vector3 instance
        Dim Point As New OpenTK.Vector3()
        Point.X = x1
        Point.Y = y1
        Point.Z = z1

        Dim screenPoint As Vector2 = Convert3DTo2D(Point)

        Dim font As New Font("Meiryo UI", 10)
        Dim color As Color = Color.Red

        ' Create a bitmap with the text
        Dim tempBitmap As New Bitmap(1, 1)
        Dim tempGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tempBitmap)
        Dim textSize As SizeF = tempGraphics.MeasureString(Text, font)
        ' These assign the class fields width and height, not locals, so the values remain after
        ' the call.
        width = CInt(textSize.Width)
        height = CInt(textSize.Height)

        Dim bitmap As New Bitmap(tempBitmap, New Size(width, height))
        Dim graphics As System.Drawing.Graphics = Graphics.FromImage(bitmap)
        graphics.Clear(Color.Transparent) ' Clear the background to transparent
        graphics.DrawString(Text, font, New SolidBrush(color), PointF.Empty)

        ' The box is hidden while its size, image and position change, then shown and refreshed
        ' together with OGLmain.Panel1.
        OGLmain.PictureBox1.Visible = False

        OGLmain.PictureBox1.Width = width
        OGLmain.PictureBox1.Height = height
        OGLmain.PictureBox1.Image = bitmap
        OGLmain.PictureBox1.Left = CInt(screenPoint.X)
        OGLmain.PictureBox1.Top = CInt(screenPoint.Y)

        Console.WriteLine("X=" + screenPoint.X.ToString + ",   Y=" + screenPoint.Y.ToString)

        OGLmain.PictureBox1.Visible = True
        OGLmain.PictureBox1.Refresh()
        OGLmain.Panel1.Refresh()

    End Sub


    ''' <summary>
    ''' Projects a model point to control pixels on the CPU. NDC x from -1 to 1 maps to 0 to the
    ''' width; NDC y is flipped because screen rows grow downward. For example, on an 800 by 600
    ''' control, NDC (0, 0) gives (400, 300) and (1, 1) gives (800, 0). When W is near zero, the
    ''' result is (0, 0).
    ''' </summary>
    Private Function Convert3DTo2D(position As Vector3) As Vector2

        Dim result As New Vector2

        Dim translationMatrix0 As Matrix4 = Matrix4.CreateTranslation(X, Y, Z)
        ' translationMatrix is a field, so this product stays in it after the call. DrawObject
        ' resets it to identity at every paint.
        translationMatrix *= translationMatrix0

        Dim PP As Matrix4 = modelViewMatrix * projectionMatrix
        ' OpenTK multiplies row vectors on the left, so in this chain the leftmost matrix acts on
        ' the point first and projectionMatrix acts last.
        Dim combinedMatrix As Matrix4 = translationMatrix * scalingMatrix * inverseTranslationMatrix * PP

        ' 回転行列を適用する: TransformVector uses the upper 3×3 (rotation) of modelViewMatrix only

        ' Apply combined transformations to the vertex position
        Dim new_position As Vector4 = Vector4.Transform(New Vector4(Vector3.TransformVector(position, modelViewMatrix), 1.0F), combinedMatrix)

        ' Perspective division エラー対応　20231125
        If Math.Abs(new_position.W) >= 0.00001 Then

            new_position.X = new_position.X / new_position.W
            new_position.Y = new_position.Y / new_position.W
            result.X = (new_position.X + 1) * glControl.Width / 2.0F
            result.Y = (1 - new_position.Y) * glControl.Height / 2.0F
        Else
            result.X = 0
            result.Y = 0
            Debug.WriteLine("Vertex is at infinity or behind the camera.")
        End If

        Console.WriteLine("X=" + result.X.ToString + ",  Y=" + result.Y.ToString)
        Return result
    End Function


    ''' <summary>
    ''' The GL transforms between PushMatrix and PopMatrix change only the GL matrix stack, and the
    ''' stack is restored before returning. The result is computed from the projectionMatrix and
    ''' modelViewMatrix fields, with the point first shifted by 10 on each axis.
    ''' </summary>
    Private Function Map3DTo2D(X1 As Double, Y1 As Double, Z1 As Double) As Vector2

        GL.PushMatrix()

        ' Translate to the desired position
        GL.Translate(X, Y, Z)

        ' 各形状に対してRotate操作を行う
        GL.Translate(AxisRotationX, AxisRotationY, 0)
        GL.Rotate(RotateY, 0.0, 1.0, 0.0)
        GL.Rotate(RotateX, 1.0, 0.0, 0.0)
        GL.Translate(-AxisRotationX, -AxisRotationY, 0)

        For Each rsInfo As RotateScaleInfo In RotateScaleInfos
            If rsInfo.RotateInfo.Enable Then
                Dim rs As RotateInfo = rsInfo.RotateInfo
                GL.Translate(rs.AxisRotationX, rs.AxisRotationY, 0)
                GL.Rotate(rs.RotateY, 0.0, 1.0, 0.0)
                GL.Rotate(rs.RotateX, 1.0, 0.0, 0.0)
                GL.Translate(-rs.AxisRotationX, -rs.AxisRotationY, 0)
            End If

            If rsInfo.ScaleInfo.Enable Then
                Dim scl As ScaleInfo = rsInfo.ScaleInfo
                Scale(scl.Scale, scl.ScaleCenterX, scl.ScaleCenterY)
            End If
        Next

        ' Combine the modelview and projection matrices
        Dim combinedMatrix3 As Matrix4 = projectionMatrix * modelViewMatrix

        ' Create an orthographic projection matrix for 2D space conversion
        Dim orthoMatrix As Matrix4 = Matrix4.CreateOrthographicOffCenter(0, glControl.Width, glControl.Height, 0, -1, 1)

        ' Transform the 3D position to normalized device coordinates (NDC)
        Dim ndcPosition As Vector4 = Vector4.Transform(New Vector4(New Vector3(X1 + 10, Y1 + 10, Z1 + 10), 1.0), combinedMatrix3)

        ' Transform the NDC position to 2D space using the orthographic projection matrix
        ndcPosition = Vector4.Transform(ndcPosition, orthoMatrix)

        Dim screenX As Double = ndcPosition.X
        Dim screenY As Double = glControl.Height + ndcPosition.Y

        Console.WriteLine("X=" + screenX.ToString + ",  Y=" + screenY.ToString)

        GL.PopMatrix()
        Return New Vector2(CSng(screenX), CSng(screenY))

    End Function

#Region "ModelDraw"
    '20230823
    Public Sub DrawAllModel()

        Dim i As Long
        Dim A As Double
        Dim H As Double
        Dim B As Double
        Dim TW As Double
        Dim T1 As Double
        Dim Dia As Double
        Dim Tf As Double
        Dim D As Double
        Dim R1 As Double

        '20240909
        Dim V1 As New ClassFunction3D.Point3D
        Dim V2 As New ClassFunction3D.Point3D
        ' Colours shared by the section cases below. The Color values convert to Color4 on
        ' assignment.
        Dim CLA As Color4 = Color.FromArgb(179, 0, 0)
        Dim CLB01 As Color4 = Color.FromArgb(139, 0, 0)
        Dim CLC As Color4 = Color4.DarkMagenta
        Dim CLB02 As Color4 = Color.FromArgb(99, 0, 0)
        Dim CLBF As Color4 = Color.FromArgb(139, 0, 0)
        Dim colBrass1 As Color4 = Color.FromArgb(182, 144, 95)
        Dim colBrass2 As Color4 = Color.FromArgb(222, 184, 135)
        Dim ColKanagata1 As Color4 = Color.FromArgb(88, 88, 88)
        Dim ColKanagata2 As Color4 = Color.FromArgb(128, 128, 128)

        ' Bounds are rebuilt from zero on every pass and filled while the members are drawn, which
        ' is why DrawHplane and glDrawAxes run after the member loop.
        ResetMaxAndMinVertex()

        GL.PushMatrix()

        For i = 0 To OGLcommon.ModelData.Elem.Count - 1

            V1 = OGLcommon.ModelData.Elem(i).Node1.Point
            V2 = OGLcommon.ModelData.Elem(i).Node2.Point

            Dim Dx As Double = V2.X - V1.X
            Dim Dy As Double = V2.Y - V1.Y
            Dim Dz As Double = V2.Z - V1.Z

            ' JK2 is the world Y axis, or world X for members with no change in X or Z. Those
            ' members run along Y, where a Y reference would be parallel to the member.
            Dim JK2 As New ClassFunction3D.Point3D(0, 1, 0)

            If Dx = 0 And Dz = 0 Then
                JK2.X = 1
                JK2.Y = 0
                JK2.Z = 0
            End If

            Dim JK3 As ClassFunction3D.Point3D = JK2.Normalize()
            Dim JK1 As ClassFunction3D.Point3D = JK3.Rotate(V2 - V1, 1.5707963267948966)

            With OGLcommon.ModelData.Elem(i).Sect

                ' Each section type reads P1 to P4 as its own sizes. For the H, B, M and Kanagata3
                ' cases, Deg is 90 when AnaType is 3 and 0 otherwise. Their Hanzai variants and
                ' Kanagata4 take the opposite value, so they get the other layout of the same
                ' drawing routine.
                Select Case .TypeNo

                    Case ClassSections.DB_Shape.Square 'シンプルな角太の場合
                        ' P1 and P2 are passed to CalBxD as its A and I, and the resulting sizes
                        ' are multiplied by 10 before drawing, as are the Kanagata1 sizes below.
                        Call CalBxD(.P1, .P2, B, D)
                        B = B * 10
                        D = D * 10
                        glCubeOne(V1, V2, JK3, JK1, B, D, Color.LightGray, Color.LightGray, True)

                    Case ClassSections.DB_Shape.Kanagata1 'Kanagata TypeUP 金型
                        B = .P1 * 10
                        D = .P2 * 10
                        glCubeOne(V1, V2, JK3, JK1, B, D, ColKanagata1, ColKanagata2, True)

                    Case ClassSections.DB_Shape.H 'H Angle  polygon 
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_H(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 90, 0), CLA, CLB01)

                    Case ClassSections.DB_Shape.Hanzai 'Hanzai
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_H(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 0, 90), CLA, CLB01)

                    Case ClassSections.DB_Shape.B
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_B(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 90, 0), CLB02, CLBF)

                    Case ClassSections.DB_Shape.Hanzai1
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_B(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 0, 90), CLBF, CLB02)

                    Case ClassSections.DB_Shape.P
                        Dia = .P1
                        T1 = .P2

                        glSteel_P(V1, V2, Dia, T1, CLC)

                    Case ClassSections.DB_Shape.Kanagata2
                        B = .P1
                        D = .P2
                        ' The colB and colD colours trade places with AnaType. Kanagata2_Hanzai
                        ' below uses the opposite pairing and also reads P1 and P2 the other way
                        ' round.
                        If OGLcommon.SafranInput.AnaType = 3 Then

                            glCubeOne(V1, V2, JK3, JK1, B, D, colBrass2, colBrass1, True)

                        Else

                            glCubeOne(V1, V2, JK3, JK1, B, D, colBrass1, colBrass2, True)

                        End If

                    Case ClassSections.DB_Shape.Kanagata2_Hanzai
                        B = .P2
                        D = .P1
                        If OGLcommon.SafranInput.AnaType = 3 Then

                            glCubeOne(V1, V2, JK3, JK1, B, D, colBrass1, colBrass2, True)

                        Else

                            glCubeOne(V1, V2, JK3, JK1, B, D, colBrass2, colBrass1, True)

                        End If

                    Case ClassSections.DB_Shape.M
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_M(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 90, 0), CLA, CLB01)

                    Case ClassSections.DB_Shape.M_Hanzai
                        H = .P1
                        B = .P2
                        TW = .P3
                        Tf = .P4
                        glSteel_M(V1, V2, H, B, TW, Tf, If(OGLcommon.SafranInput.AnaType = 3, 0, 90), CLA, CLB01)

                    Case ClassSections.DB_Shape.Kanagata3
                        A = .P1 '2023/12/4
                        B = .P2 '2023/12/4
                        TW = .P3
                        R1 = .P4
                        glSteel_Y(V1, V2, A, B, TW, R1, If(OGLcommon.SafranInput.AnaType = 3, 90, 0), CLA, CLB01)

                    Case ClassSections.DB_Shape.Kanagata4
                        A = .P1 '2023/12/4
                        B = .P2 '2023/12/4
                        TW = .P3
                        R1 = .P4
                        glSteel_Y(V1, V2, A, B, TW, R1, If(OGLcommon.SafranInput.AnaType = 3, 0, 90), CLA, CLB01)

                End Select
            End With

        Next

        'グリッド線描画
        DrawHplane()

        '軸線描画
        glDrawAxes()

        GL.PopMatrix()

    End Sub

    Private Sub CalBxD(A As Double, I As Double, ByRef B As Double, ByRef D As Double)
        If OGLcommon.CompareDouble(I, 0.000001, 0.0000000001) = True Then
            Dim tmp As Double = Math.Sqrt(A)
            D = tmp
            B = tmp
        Else
            D = Math.Sqrt(12 * I / A)
            B = A / D
        End If
    End Sub

    ''' <summary>
    ''' Draws a checkered, half-transparent floor below the model from the bounds of the current
    ''' pass. Each cell is a twentieth of the X range wide. The grid starts one cell before the
    ''' minimum on both floor axes, runs 22 columns and adds rows until it passes the maximum. It
    ''' sits d1 below the lowest height, where d1 is a tenth of the height range, capped at 500.
    ''' </summary>
    Private Sub DrawHplane()

        Dim x As Double
        Dim y As Double
        Dim z As Single

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim d1 As Double

        If OGLcommon.SafranInput.AnaType = 3 Then

            ' The height axis is model Z when AnaType is 3 and model Y otherwise, matching the
            ' vertex swap.
            d1 = (maxValueNormalizedCoordinates(2) - minValueNormalizedCoordinates(2)) * 0.1

        Else
            d1 = (maxValueNormalizedCoordinates(1) - minValueNormalizedCoordinates(1)) * 0.1
        End If

        If d1 > 500 Then d1 = 500

        Dim v1 As New ClassFunction3D.Point3D
        Dim v2 As New ClassFunction3D.Point3D
        Dim v3 As New ClassFunction3D.Point3D
        Dim v4 As New ClassFunction3D.Point3D
        Dim a As Color4
        Dim xmin As Double
        Dim Ymin As Double
        Dim xmax As Double
        Dim Ymax As Double
        Dim dy As Double

        xmin = minValueNormalizedCoordinates(0)
        xmax = maxValueNormalizedCoordinates(0)

        If OGLcommon.SafranInput.AnaType = 3 Then

            Ymin = minValueNormalizedCoordinates(1)
            Ymax = maxValueNormalizedCoordinates(1)

        Else

            Ymin = minValueNormalizedCoordinates(2)
            Ymax = maxValueNormalizedCoordinates(2)

        End If

        ' For example, X from 0 to 2000 gives cells of 100 and columns from -100 to 2100. A floor
        ' axis from 0 to 1000 gives rows from -100 to 1100, and heights from 0 to 300 put the
        ' floor at -30.
        dy = (xmax - xmin) / 20.0

        xmin = xmin - dy

        Ymin = Ymin - dy
        i = 0
        j = 0

        If OGLcommon.SafranInput.AnaType = 3 Then
            z = minValueNormalizedCoordinates(2) - d1
        Else
            z = minValueNormalizedCoordinates(1) - d1
        End If

        x = xmin - dy
        For k = 0 To 21
            x = x + dy
            i = i + 1
            ' i flips with each column and j starts from i and flips with each row, so
            ' neighbouring cells always differ in colour.
            If i = 2 Then i = 0
            j = i
            y = Ymin - dy
            Do While y < Ymax
                y = y + dy

                Select Case j
                    Case 0
                        a = Color4.LightBlue
                    Case 1
                        a = Color4.Yellow
                End Select
                ' The point is written as (x, height, floor coordinate). Since glPolygonFixed only
                ' negates Z, this places the floor in the same GL space as the swapped model in
                ' both AnaType cases.
                v1.X = x
                v1.Y = z
                v1.Z = y
                v2.X = x + dy
                v2.Y = z
                v2.Z = y
                v3.X = x + dy
                v3.Y = z
                v3.Z = y + dy
                v4.X = x
                v4.Y = z
                v4.Z = y + dy
                ' Alpha 0.5 relies on the blending that SetProjection enables.
                a.A = 0.5
                glPolygonFixed(v1, v2, v3, v4, a)
                j = j + 1
                If j = 2 Then j = 0
            Loop
        Next k
    End Sub

#End Region


#Region "Mouse Operation"


    ''' <summary>
    ''' Right and left presses record the start point for dragging, and a left press also copies X
    ''' and Y into _realPoint. A middle press resets the projection, camera and scale through
    ''' ResetPerspective. Input before InitOpenGL finishes, or after CloseOpenGL, is ignored.
    ''' </summary>
    Private Sub glControl_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

        If OpenGLFlag = False Then Exit Sub

        If e.Button = MouseButtons.Right Then
            mouseLastX = e.X
            mouseLastY = e.Y
        ElseIf e.Button = MouseButtons.Left Then
            _realPoint.X = CSng(X)
            _realPoint.Y = CSng(Y)
            mouseLastX = e.X
            mouseLastY = e.Y
        ElseIf e.Button = MouseButtons.Middle Then
            ResetPerspective()

        End If

        _oldPoint.X = e.X
        _oldPoint.Y = e.Y

    End Sub

    ''' <summary>
    ''' Turns a pixel step into a world-space pan: the camera's right vector (forward cross up,
    ''' normalised) times deltaX, minus up times deltaY, all scaled by 50. For example, looking down
    ''' -Z with up +Y gives a right vector of (1, 0, 0), so deltaX 2 yields (100, 0, 0). It reads
    ''' the working camera, which SetSight refreshes at each paint.
    ''' </summary>
    Private Function CalculationOfRotationDifference(deltaX As Single, deltaY As Single) As Vector3

        Return ((Vector3.Cross(cameraTarget - cameraPosition, cameraUp).Normalized * deltaX - cameraUp * deltaY) * 50)

    End Function

    ''' <summary>
    ''' Same vector as CalculationOfRotationDifference, without the factor of 50.
    ''' </summary>
    Private Function CoordinateTransformation(deltaX As Single, deltaY As Single) As Vector3
        Return Vector3.Cross(cameraTarget - cameraPosition, cameraUp).Normalized * deltaX - cameraUp * deltaY
    End Function

    Private Sub glControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        If OpenGLFlag = False Then Exit Sub

        ' A left drag pans. The step is the last position minus the current one, so dragging left
        ' gives a positive dx and moves the camera and target right together. While mouseStep is
        ' positive the step is divided by it, so at zoom level 2 a 10-pixel drag counts as 5.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim dx As Single = mouseLastX - e.X
            Dim dy As Single = mouseLastY - e.Y


            If mouseStep > 0 AndAlso Not OGLcommon.CompareDouble(mouseStep, 0, 0.00001) Then
                dx = CSng(dx / mouseStep)
                dy = CSng(dy / mouseStep)
            End If

            mouseMovementDistance += New Vector2(dx, dy)

            Dim deltaxy As Vector3 = CalculationOfRotationDifference(dx, dy)

            ' Both cameraMovingDifference and mouseMovementDistance grow with every pan step. The
            ' right-drag branch uses them to separate the pan from the orbit centre.
            cameraMovingDifference += deltaxy
            cameraPositionMouse += deltaxy
            cameraTargetMouse += deltaxy

            glControl.Invalidate()
            mouseLastX = e.X
            mouseLastY = e.Y
            Exit Sub


        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then

            ' A right drag orbits the eye about the unpanned target, which is cameraTargetMouse
            ' minus the accumulated pan. Horizontal movement turns about world Y and vertical
            ' movement turns about the camera's right axis, each at 0.5 degrees per pixel, so 10
            ' pixels to the right turn 5 degrees.
            Dim Dy As Integer = e.X - mouseLastX
            Dim Dz As Integer = e.Y - mouseLastY
            ' Rotate 

            Dim center As OpenTK.Vector3 = cameraTargetMouse - cameraMovingDifference
            Dim eye As OpenTK.Vector3 = cameraPositionMouse

            Dim speed As Single = 0.5F

            Dim elevationAngle As Single = speed * Dz
            Dim azimuthAngle As Single = speed * Dy

            Dim axis0 As OpenTK.Vector3 = OpenTK.Vector3.UnitY
            ' The pending *Mouse values, not the copies taken in SetSight at the last paint, so
            ' several moves between two paints each rotate on from the one before.
            Dim axis1 As OpenTK.Vector3 = Vector3.Cross(center - eye, cameraUpMouse)
            Dim elevationAxis As Vector3 = axis1.Normalized()
            Dim azimuthAxis As Vector3 = axis0

            Dim azimuthRotation As Quaternion = Quaternion.FromAxisAngle(azimuthAxis, MathHelper.DegreesToRadians(azimuthAngle))
            Dim elevationRotation As Quaternion = Quaternion.FromAxisAngle(elevationAxis, MathHelper.DegreesToRadians(elevationAngle))

            ' In OpenTK's row-vector order, the azimuth turn is applied first and the elevation
            ' turn second.
            Dim rotationMatrix As Matrix4 = Matrix4.CreateFromQuaternion(azimuthRotation) * Matrix4.CreateFromQuaternion(elevationRotation)

            'モデリング系
            cameraPositionMouse = Vector3.TransformPosition((eye - center), rotationMatrix) + center
            ' The up vector is turned with the same matrix so it stays square to the new view. The
            ' matrix has no translation part, so TransformPosition acts on up as a direction.
            cameraUpMouse = Vector3.TransformPosition(cameraUpMouse, rotationMatrix)
            cameraTargetMouse = center

            ' The pan is rebuilt from the total drag distance in the camera frame of the last
            ' paint and added back to the target.
            cameraMovingDifference = CalculationOfRotationDifference(mouseMovementDistance.X, mouseMovementDistance.Y)
            cameraTargetMouse += cameraMovingDifference

            glControl.Invalidate()

            mouseLastX = e.X
            mouseLastY = e.Y


            Exit Sub


        End If


    End Sub

    ''' <summary>
    ''' Moves the eye along the view direction by 50 units per wheel unit, so a standard notch of
    ''' 120 is 6000 units before division. While mouseStep is positive the delta is divided by it,
    ''' and mouseStep grows by the divided delta over 120. Notches forward from 0 therefore give
    ''' 6000, 6000, 3000 and then 2400, so zooming in slows down. Backward notches from a mouseStep
    ''' of 0 or less stay at -6000.
    ''' </summary>
    Private Sub glControl_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)

        If OpenGLFlag = False Then Exit Sub

        Dim delta As Double = e.Delta

        If mouseStep > 0 AndAlso Not OGLcommon.CompareDouble(mouseStep, 0, 0.00001) Then
            delta /= mouseStep
        End If
        mouseStep += delta / 120.0

        Dim nextPositionStep As Single = CSng(delta * 50.0)
        ' The direction comes from the working camera of the last paint.
        Dim direction As Vector3 = ((cameraTarget - cameraPosition))
        direction.Normalize()

        ' A step is taken only if the eye's Z keeps its sign afterwards, so the eye cannot pass
        ' the plane z = 0; in that case only backward scrolling still moves. For example, eye Z
        ' 6946 with direction Z -1 and a 6000 step gives 946, which is allowed; a second step
        ' would reach -5054 and is refused. mouseStep has already changed even when the step is
        ' refused.
        If cameraPositionMouse.Z * (cameraPositionMouse.Z + direction.Z * nextPositionStep) > 0 Then
            cameraPositionMouse += (direction * nextPositionStep)
            glControl.Invalidate()
            Exit Sub
        ElseIf e.Delta < 0 Then
            cameraPositionMouse += (direction * nextPositionStep)
            glControl.Invalidate()
            Exit Sub
        End If


    End Sub
#End Region

    ''' <summary>
    ''' One rotation step for DrawObject: RotateX and RotateY in degrees about a pivot at
    ''' (AxisRotationX, AxisRotationY, 0). Enable stays False until setRotateInfo runs, so
    ''' scale-only entries skip the rotation.
    ''' </summary>
    Public Class RotateInfo
        Public Enable As Boolean = False
        Public AxisRotationX As Double = 0
        Public AxisRotationY As Double = 0
        Public RotateX As Double = 0
        Public RotateY As Double = 0
    End Class

    ''' <summary>
    ''' One uniform scale about (ScaleCenterX, ScaleCenterY, 0). With Scale 1 and Enable False, it
    ''' changes nothing until setScaleInfo sets it.
    ''' </summary>
    Public Class ScaleInfo
        Public Enable As Boolean = False
        Public ScaleCenterX As Double = 0
        Public ScaleCenterY As Double = 0
        Public Scale As Double = 1
    End Class

    ''' <summary>
    ''' Pairs one rotation step with one scale step. Both parts are created with the entry, so
    ''' DrawObject can test their Enable flags directly, and each setter switches its own part on.
    ''' </summary>
    Public Class RotateScaleInfo
        Public RotateInfo As ClassOpenGL.RotateInfo = New ClassOpenGL.RotateInfo()
        Public ScaleInfo As ClassOpenGL.ScaleInfo = New ClassOpenGL.ScaleInfo()

        Public Sub setRotateInfo(axisRotationX As Double, axisRotationY As Double, rotateX As Double, rotateY As Double)
            Me.RotateInfo.AxisRotationX = axisRotationX
            Me.RotateInfo.AxisRotationY = axisRotationY
            Me.RotateInfo.RotateX = rotateX
            Me.RotateInfo.RotateY = rotateY
            Me.RotateInfo.Enable = True
        End Sub

        Public Sub setScaleInfo(ScaleCenterX As Double, ScaleCenterY As Double, Scale As Double)
            Me.ScaleInfo.ScaleCenterX = ScaleCenterX
            Me.ScaleInfo.ScaleCenterY = ScaleCenterY
            Me.ScaleInfo.Scale = Scale
            Me.ScaleInfo.Enable = True
        End Sub
    End Class

End Class
