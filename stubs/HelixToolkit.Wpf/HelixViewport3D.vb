' Stand-in for the HelixToolkit.Wpf 3D viewport, which NuGet does not serve. It is a plain WPF
' Viewport3D with a perspective camera and only the members ReliefMeshViewer uses; the display
' options and mouse gestures are kept as set but add no interaction of their own.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace HelixToolkit.Wpf

    Public Enum CameraRotationMode
        Turntable
    End Enum

    Public Class HelixViewport3D
        Inherits ContentControl

        Private ReadOnly _viewport As New Viewport3D()
        Private ReadOnly _camera As New PerspectiveCamera(New Point3D(0, -10, 10), New Vector3D(0, 10, -10),
                                                          New Vector3D(0, 0, 1), 45)

        Public Property ShowCoordinateSystem As Boolean
        Public Property ShowViewCube As Boolean
        Public Property ZoomExtentsWhenLoaded As Boolean
        Public Property ModelUpDirection As Vector3D = New Vector3D(0, 0, 1)
        Public Property CameraRotationMode As CameraRotationMode
        Public Property RotateGesture As MouseGesture
        Public Property PanGesture As MouseGesture
        Public Property ZoomRectangleGesture As MouseGesture
        Public Property IsHeadLightEnabled As Boolean

        Public Event CameraChanged As EventHandler

        Public Sub New()
            _viewport.Camera = _camera
            Content = _viewport
            AddHandler Loaded, Sub(s, e) If ZoomExtentsWhenLoaded Then ZoomExtents(0)
        End Sub

        Public ReadOnly Property Children As Visual3DCollection
            Get
                Return _viewport.Children
            End Get
        End Property

        Public ReadOnly Property Camera As ProjectionCamera
            Get
                Return _camera
            End Get
        End Property

        ''' <summary>
        ''' Moves the camera along its look direction until the bounding sphere of the shown models
        ''' fits the field of view. The change is made at once, whatever the animation time.
        ''' </summary>
        Public Sub ZoomExtents(animationTime As Double)
            Dim bounds As Rect3D = Rect3D.Empty
            For Each child As Visual3D In _viewport.Children
                bounds.Union(VisualTreeHelper.GetDescendantBounds(child))
            Next
            If bounds.IsEmpty Then Exit Sub
            Dim center As New Point3D(bounds.X + bounds.SizeX / 2, bounds.Y + bounds.SizeY / 2, bounds.Z + bounds.SizeZ / 2)
            Dim radius As Double = New Vector3D(bounds.SizeX, bounds.SizeY, bounds.SizeZ).Length / 2
            Dim dir As Vector3D = _camera.LookDirection
            If dir.LengthSquared = 0 OrElse radius = 0 Then Exit Sub
            dir.Normalize()
            Dim distance As Double = radius / Math.Sin(_camera.FieldOfView * Math.PI / 360)
            _camera.Position = center - dir * distance
            _camera.LookDirection = dir * distance
            RaiseEvent CameraChanged(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
