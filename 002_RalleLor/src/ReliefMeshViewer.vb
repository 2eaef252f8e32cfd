' Hosts a 3D viewport inside a WinForms control and renders a height grid as a solid block: a
' shaded top surface, vertical side walls and a flat bottom. BuildModel is shared and returns a
' frozen Model3DGroup, so a model can be built apart from the control (PrepareModel returns it as
' Object) and later passed to ShowPrepared or ShowModel. ShowModel records the model size for
' camera framing and reframes on the first model or after RequestResetOnNextShow. A fixed rig
' supplies ambient and top light, and a head light is re-aimed along the camera's look direction
' whenever the camera changes.
Imports System.Windows.Forms.Integration
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf

Public Class ReliefMeshViewer
    Inherits UserControl

    Private _host As ElementHost
    Private _viewport As HelixViewport3D
    Private _modelVisual As ModelVisual3D
    Private _ambient As AmbientLight
    Private _headLight As DirectionalLight
    Private _topLight As DirectionalLight

    ''' <summary>
    ''' Model extents in mm, written by ShowModel and read by ResetView; these defaults apply until
    ''' a model is shown, and _topMm is base plus relief depth.
    ''' </summary>
    Private _widthMm As Double = 100.0
    Private _heightMm As Double = 100.0
    Private _topMm As Double = 5.0
    Public Property StockColor As Color = Color.FromRgb(222, 196, 150)

    ''' <summary>
    ''' Set by RequestResetOnNextShow and cleared by the next ShowModel, which then reframes even
    ''' though a model is already displayed.
    ''' </summary>
    Private _resetOnNextShow As Boolean = False

    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.BackColor = System.Drawing.Color.FromArgb(43, 34, 51)

        ' Any exception here is swallowed, which can leave _viewport as Nothing; ShowGrid,
        ' ShowModel and ResetView check for that and then do nothing.
        Try
            _viewport = New HelixViewport3D() With {
                .Background = New SolidColorBrush(Color.FromRgb(43, 34, 51)),
                .ShowCoordinateSystem = False,
                .ShowViewCube = True,
                .ZoomExtentsWhenLoaded = True,
                .ModelUpDirection = New Vector3D(0, 0, 1),
                .CameraRotationMode = CameraRotationMode.Turntable,
                .RotateGesture = New MouseGesture(MouseAction.LeftClick),
                .PanGesture = New MouseGesture(MouseAction.RightClick),
                .ZoomRectangleGesture = New MouseGesture(MouseAction.LeftClick, System.Windows.Input.ModifierKeys.Control),
                .IsHeadLightEnabled = False
            }

            ' The viewport's built-in head light is disabled, so these three lights are the only
            ' lighting, and only _headLight is later re-aimed.
            _ambient = New AmbientLight(Color.FromRgb(140, 140, 140))
            _headLight = New DirectionalLight(Color.FromRgb(50, 50, 50), New Vector3D(-1, -1, -1))
            _topLight = New DirectionalLight(Color.FromRgb(90, 90, 90), New Vector3D(0, 0, -1))

            Dim rig As New Model3DGroup()
            rig.Children.Add(_ambient)
            rig.Children.Add(_headLight)
            rig.Children.Add(_topLight)
            ' The lights sit in their own visual, so replacing _modelVisual.Content never removes
            ' them.
            _viewport.Children.Add(New ModelVisual3D() With {.Content = rig})

            _modelVisual = New ModelVisual3D()
            _viewport.Children.Add(_modelVisual)

            ' Every camera move re-aims the head light so the faces toward the viewer stay lit.
            AddHandler _viewport.CameraChanged, Sub(s, e) UpdateHeadLight()

            _host = New ElementHost() With {
                .Dock = DockStyle.Fill,
                .Child = _viewport
            }
            Me.Controls.Add(_host)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Points the directional head light along the camera's look direction and skips a zero-length
    ''' direction, which has no orientation.
    ''' </summary>
    Private Sub UpdateHeadLight()
        If _viewport Is Nothing OrElse _headLight Is Nothing Then Exit Sub
        Dim cam As ProjectionCamera = _viewport.Camera
        If cam Is Nothing Then Exit Sub
        Dim dir As Vector3D = cam.LookDirection
        If dir.LengthSquared > 0 Then _headLight.Direction = dir
    End Sub

    Public Sub ClearMesh()
        If _modelVisual IsNot Nothing Then _modelVisual.Content = Nothing
    End Sub

    Public Sub ShowGrid(ByVal heights(,) As Single, ByVal gridW As Integer, ByVal gridH As Integer,
                        ByVal widthMm As Double, ByVal heightMm As Double,
                        ByVal depthMm As Double, ByVal baseMm As Double)
        If _viewport Is Nothing OrElse heights Is Nothing OrElse gridW < 2 OrElse gridH < 2 Then Exit Sub
        ShowModel(BuildModel(heights, gridW, gridH, widthMm, heightMm, depthMm, baseMm, StockColor),
                  widthMm, heightMm, depthMm, baseMm)
    End Sub

    ''' <summary>
    ''' Builds the model without touching the viewport; pass the result to ShowPrepared with the
    ''' same dimensions.
    ''' </summary>
    Public Function PrepareModel(ByVal heights(,) As Single, ByVal gridW As Integer, ByVal gridH As Integer,
                                 ByVal widthMm As Double, ByVal heightMm As Double,
                                 ByVal depthMm As Double, ByVal baseMm As Double) As Object
        Return BuildModel(heights, gridW, gridH, widthMm, heightMm, depthMm, baseMm, StockColor)
    End Function

    Public Sub ShowPrepared(ByVal model As Object, ByVal widthMm As Double, ByVal heightMm As Double,
                            ByVal depthMm As Double, ByVal baseMm As Double)
        ' An argument that is not a Model3DGroup becomes Nothing, and ShowModel then returns
        ' without change.
        ShowModel(TryCast(model, Model3DGroup), widthMm, heightMm, depthMm, baseMm)
    End Sub

    Public Sub ShowModel(ByVal model As Model3DGroup,
                         ByVal widthMm As Double, ByVal heightMm As Double,
                         ByVal depthMm As Double, ByVal baseMm As Double)
        If _viewport Is Nothing OrElse model Is Nothing Then Exit Sub
        ' Read before Content is replaced: an empty visual (nothing shown yet, or after ClearMesh)
        ' counts as a first show and triggers ResetView.
        Dim firstShow As Boolean = (_modelVisual.Content Is Nothing)
        _widthMm = widthMm
        _heightMm = heightMm
        _topMm = baseMm + depthMm
        _modelVisual.Content = model
        If firstShow OrElse _resetOnNextShow Then
            _resetOnNextShow = False
            ResetView()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null array or a grid smaller than 2x2. heights is indexed (row, col),
    ''' and each value is scaled by depthMm above baseMm; row 0 is placed at y = heightMm, so the
    ''' first row ends up at the back.
    ''' </summary>
    Public Shared Function BuildModel(ByVal heights(,) As Single, ByVal gridW As Integer, ByVal gridH As Integer,
                                      ByVal widthMm As Double, ByVal heightMm As Double,
                                      ByVal depthMm As Double, ByVal baseMm As Double,
                                      ByVal stock As Color) As Model3DGroup
        If heights Is Nothing OrElse gridW < 2 OrElse gridH < 2 Then Return Nothing

        ' Spacing between samples, e.g. 101 columns across 100 mm gives sx = 1 mm.
        Dim sx As Double = widthMm / (gridW - 1)
        Dim sy As Double = heightMm / (gridH - 1)

        Dim relief As New MeshGeometry3D()
        Dim pos As New Point3DCollection(gridW * gridH)
        Dim nrm As New Vector3DCollection(gridW * gridH)
        Dim uvs As New PointCollection(gridW * gridH)
        Dim idx As New Int32Collection(6 * (gridW - 1) * (gridH - 1))

        ' Turns a height difference per sample step into mm of rise per mm of run. With depth 5
        ' mm, sx 1 mm, and neighbours 0.2 apart over a two-step central difference, dZdx is 0.2 *
        ' 5 / 1 / 2 = 0.5.
        Dim pixToMm = depthMm / sx
        Dim pixRowToMm = depthMm / sy

        For row = 0 To gridH - 1
            Dim yMm = (gridH - 1 - row) * sy
            ' Neighbour indices clamp at the borders, so edge samples use a one-step difference
            ' instead of a two-step central one; the divisors (cPlus - cMinus) and (rPlus -
            ' rMinus) follow that.
            Dim rMinus = Math.Max(0, row - 1)
            Dim rPlus = Math.Min(gridH - 1, row + 1)
            For col = 0 To gridW - 1
                Dim hn As Double = heights(row, col)
                pos.Add(New Point3D(col * sx, yMm, baseMm + hn * depthMm))

                Dim cMinus = Math.Max(0, col - 1)
                Dim cPlus = Math.Min(gridW - 1, col + 1)
                Dim dZdx = (heights(row, cPlus) - heights(row, cMinus)) * pixToMm / (cPlus - cMinus)

                ' Rows run opposite to y, so the y slope subtracts the row below (rPlus) from the
                ' row above (rMinus).
                Dim dZdy = (heights(rMinus, col) - heights(rPlus, col)) * pixRowToMm / (rPlus - rMinus)

                ' For a surface z = f(x, y) the upward normal is (-dz/dx, -dz/dy, 1); a flat spot
                ' gives (0, 0, 1).
                Dim nv = New Vector3D(-dZdx, -dZdy, 1.0)
                nv.Normalize()
                nrm.Add(nv)
                ' The texture u coordinate carries the height, so the horizontal gradient colours
                ' low points toward stockDark and high points toward the stock colour.
                uvs.Add(New System.Windows.Point(hn, 0.5))
            Next
        Next
        ' Each cell becomes two triangles, where i00 and i01 lie on the upper row and i10 and i11
        ' lie one row step lower in y. The windings i10, i11, i01 and i10, i01, i00 are
        ' counter-clockwise seen from +z, so front faces point up.
        For row = 0 To gridH - 2
            For col = 0 To gridW - 2
                Dim i00 = row * gridW + col
                Dim i01 = i00 + 1
                Dim i10 = i00 + gridW
                Dim i11 = i10 + 1
                idx.Add(i10) : idx.Add(i11) : idx.Add(i01)
                idx.Add(i10) : idx.Add(i01) : idx.Add(i00)
            Next
        Next
        relief.Positions = pos
        relief.Normals = nrm
        relief.TextureCoordinates = uvs
        relief.TriangleIndices = idx
        ' Freezing makes the geometry immutable, and the finished group is frozen the same way.
        relief.Freeze()

        ' The base mesh closes the solid with four walls rising from z = 0 to the relief's edge
        ' heights, plus a bottom at z = 0. Each quad has its own vertices and flat normal, so the
        ' edges stay sharp.
        Dim base As New MeshGeometry3D()
        Dim bp As New Point3DCollection()
        Dim bn As New Vector3DCollection()
        Dim bi As New Int32Collection()
        Dim xMax = (gridW - 1) * sx
        Dim yMax = (gridH - 1) * sy
        ' Gives the z of sample (r, c) by the same formula as the relief vertices, so the wall
        ' tops meet the surface exactly.
        Dim bz = Function(r As Integer, c As Integer) baseMm + heights(r, c) * depthMm

        ' Front wall at y = 0, which is grid row gridH - 1, facing -y.
        For col = 0 To gridW - 2
            AddQuad(bp, bn, bi,
                    New Point3D(col * sx, 0, 0), New Point3D((col + 1) * sx, 0, 0),
                    New Point3D((col + 1) * sx, 0, bz(gridH - 1, col + 1)),
                    New Point3D(col * sx, 0, bz(gridH - 1, col)),
                    New Vector3D(0, -1, 0))
        Next
        ' Back wall at y = yMax along row 0; its corners run from high x to low x so the face
        ' turns toward +y.
        For col = 0 To gridW - 2
            AddQuad(bp, bn, bi,
                    New Point3D((col + 1) * sx, yMax, 0), New Point3D(col * sx, yMax, 0),
                    New Point3D(col * sx, yMax, bz(0, col)),
                    New Point3D((col + 1) * sx, yMax, bz(0, col + 1)),
                    New Vector3D(0, 1, 0))
        Next
        ' Left wall along column 0, where yHi is the smaller y, one row step below yLo.
        For row = 0 To gridH - 2
            Dim yLo = (gridH - 1 - row) * sy
            Dim yHi = (gridH - 2 - row) * sy
            AddQuad(bp, bn, bi,
                    New Point3D(0, yLo, 0), New Point3D(0, yHi, 0),
                    New Point3D(0, yHi, bz(row + 1, 0)),
                    New Point3D(0, yLo, bz(row, 0)),
                    New Vector3D(-1, 0, 0))
        Next
        ' Right wall along column gridW - 1, with the corner order mirrored from the left wall so
        ' it faces +x.
        For row = 0 To gridH - 2
            Dim yLo = (gridH - 1 - row) * sy
            Dim yHi = (gridH - 2 - row) * sy
            AddQuad(bp, bn, bi,
                    New Point3D(xMax, yHi, 0), New Point3D(xMax, yLo, 0),
                    New Point3D(xMax, yLo, bz(row, gridW - 1)),
                    New Point3D(xMax, yHi, bz(row + 1, gridW - 1)),
                    New Vector3D(1, 0, 0))
        Next
        ' Bottom face, clockwise seen from above, so its front faces down.
        AddQuad(bp, bn, bi,
                New Point3D(0, 0, 0), New Point3D(0, yMax, 0),
                New Point3D(xMax, yMax, 0), New Point3D(xMax, 0, 0),
                New Vector3D(0, 0, -1))
        base.Positions = bp
        base.Normals = bn
        base.TriangleIndices = bi
        base.Freeze()

        ' Shades are made by per-channel subtraction: the default stock (222,196,150) gives side
        ' (152,136,100), dark (57,46,20) and floor (22,11,0).
        Dim stockSide = Darken(stock, 70, 60, 50)
        Dim stockDark = Darken(stock, 165, 150, 130)
        Dim floorCol = Darken(stock, 200, 185, 165)

        ' The gradient runs along u only: stockDark at 0, stockSide at 0.55, stock at 1.
        Dim g As New LinearGradientBrush()
        g.StartPoint = New System.Windows.Point(0, 0)
        g.EndPoint = New System.Windows.Point(1, 0)
        g.GradientStops.Add(New GradientStop(stockDark, 0.0))
        g.GradientStops.Add(New GradientStop(stockSide, 0.55))
        g.GradientStops.Add(New GradientStop(stock, 1.0))
        g.Freeze()
        Dim reliefMat = New DiffuseMaterial(g)
        Dim baseMat = New DiffuseMaterial(New SolidColorBrush(floorCol))

        Dim grp As New Model3DGroup()
        ' BackMaterial matches the front, so faces seen from behind still render.
        grp.Children.Add(New GeometryModel3D(relief, reliefMat) With {.BackMaterial = reliefMat})
        grp.Children.Add(New GeometryModel3D(base, baseMat) With {.BackMaterial = baseMat})
        grp.Freeze()
        Return grp
    End Function

    Public Sub RequestResetOnNextShow()
        _resetOnNextShow = True
    End Sub

    ''' <summary>
    ''' Subtraction happens in Integer and is clamped at zero before CByte, e.g. 150 - 165 becomes 0
    ''' instead of failing.
    ''' </summary>
    Private Shared Function Darken(ByVal c As Color, ByVal dr As Integer, ByVal dg As Integer, ByVal db As Integer) As Color
        Return Color.FromRgb(CByte(Math.Max(0, c.R - dr)),
                             CByte(Math.Max(0, c.G - dg)),
                             CByte(Math.Max(0, c.B - db)))
    End Function

    ''' <summary>
    ''' Places the eye in front of and above the centre. A 200 x 100 mm model with _topMm 10 puts
    ''' the eye at (100, -220, 190), looking at (100, 50, 5). ZoomExtents(0) then fits the model
    ''' with no animation, and the head light is aimed at the new look direction.
    ''' </summary>
    Public Sub ResetView()
        If _viewport Is Nothing Then Exit Sub
        Dim cam As ProjectionCamera = _viewport.Camera
        If cam IsNot Nothing Then
            Dim larger As Double = Math.Max(_widthMm, _heightMm)
            Dim target As New Point3D(_widthMm / 2.0, _heightMm / 2.0, _topMm / 2.0)
            Dim eye As New Point3D(_widthMm / 2.0,
                                   -larger * 1.1,
                                   larger * 0.9 + _topMm)
            cam.Position = eye
            cam.LookDirection = target - eye
            cam.UpDirection = New Vector3D(0, 0, 1)
        End If
        _viewport.ZoomExtents(0)
        UpdateHeadLight()
    End Sub
    ''' <summary>
    ''' Appends a quad as triangles (a, b, c) and (a, c, d) over four new vertices indexed from the
    ''' current count. Corners must run counter-clockwise when seen from the side n points to.
    ''' </summary>
    Private Shared Sub AddQuad(ByVal pos As Point3DCollection, ByVal nrm As Vector3DCollection,
                               ByVal idx As Int32Collection,
                               ByVal a As Point3D, ByVal b As Point3D, ByVal c As Point3D, ByVal d As Point3D,
                               ByVal n As Vector3D)
        Dim k = pos.Count
        pos.Add(a) : pos.Add(b) : pos.Add(c) : pos.Add(d)
        nrm.Add(n) : nrm.Add(n) : nrm.Add(n) : nrm.Add(n)
        idx.Add(k) : idx.Add(k + 1) : idx.Add(k + 2)
        idx.Add(k) : idx.Add(k + 2) : idx.Add(k + 3)
    End Sub
End Class
