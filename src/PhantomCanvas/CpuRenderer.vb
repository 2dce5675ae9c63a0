' RenderSettings holds the user-adjustable fill, stroke, background and effect options, and
' CpuRenderer.Render turns a scene and those settings into pixels. Render flattens every layer's
' nodes into parallel packed arrays and effect records, hands them to one GPU renderer shared by
' all instances, then copies the returned ARGB pixels into the WriteableBitmap. After each call,
' LastBackend and LastGpuError report whether GPU output reached the bitmap or the call fell back.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class RenderSettings
	Public Property AntialiasPixels As Single = 1.0!
	Public Property Background As Color = Colors.White
	Public Property FillColor As Color = Colors.Black
	Public Property StrokeColor As Color = Colors.Black
	Public Property StrokeWidth As Single = 0.0!
	Public Property FillEnabled As Boolean = True
	Public Property StrokeEnabled As Boolean = False
	Public Property UseParallel As Boolean = True
	Public Property TileSize As Integer = 64
	Public Property UseSpatialIndex As Boolean = False
	Public Property UseGpu As Boolean = True
	Public Property ShadowEnabled As Boolean = False
	Public Property ShadowOffsetXPx As Single = 8.0F
	Public Property ShadowOffsetYPx As Single = 8.0F
	Public Property ShadowSoftnessPx As Single = 2.5F
	Public Property ShadowOpacity As Single = 0.4F
	Public Property ShadowColor As Color = Colors.Black
	Public Property GlowEnabled As Boolean = False
	Public Property GlowWidthPx As Single = 16.0F
	Public Property GlowIntensity As Single = 0.6F
	Public Property GlowColor As Color = Colors.Gold
	Public Property InnerGlowEnabled As Boolean = False
	Public Property InnerGlowWidthPx As Single = 16.0F
	Public Property InnerGlowIntensity As Single = 0.6F
	Public Property InnerGlowColor As Color = Colors.Gold
End Class

Partial Public Class CpuRenderer
	''' <summary>
	''' Shared, so every CpuRenderer instance submits work to the same GPU renderer.
	''' </summary>
	Private Shared ReadOnly _gpu As New GpuRenderer.ComputeSharpRenderer()
	Private _lastBackend As RenderBackend = RenderBackend.Gpu
	Private _lastGpuError As String
	Public ReadOnly Property LastBackend As RenderBackend
		Get
			Return _lastBackend
		End Get
	End Property

	Public ReadOnly Property LastGpuError As String
		Get
			Return _lastGpuError
		End Get
	End Property

	Public Sub Render(scene As Scene,
                      viewport As Viewport,
                      target As WriteableBitmap,
                      settings As RenderSettings,
                      ct As Threading.CancellationToken,
                      Optional dirtyWorld As List(Of RectF) = Nothing)

		' Returns before touching LastBackend or LastGpuError, so both keep the values from the
		' previous call.
		If scene Is Nothing OrElse target Is Nothing Then Return
		Try
			Dim w = target.PixelWidth
			Dim h = target.PixelHeight

			' A zero zoom is treated as 1 to avoid dividing by zero. With AntialiasPixels 1 and
			' Zoom 2, the padding is 0.5 world units, never below 0.0001.
			Dim invZoom As Single = If(viewport.Zoom <> 0.0!, 1.0! / viewport.Zoom, 1.0!)
			Dim paddingWorld As Single = Math.Max(0.0001F, settings.AntialiasPixels * invZoom)

			' Cleared up front so an error from an earlier call does not outlive a later
			' successful one.
			_lastGpuError = Nothing

			' With no layers, the scene's own node list is wrapped in a single synthetic layer, so
			' the packing loop always sees at least one layer.
			Dim layers = scene.Layers
			If layers Is Nothing OrElse layers.Count = 0 Then
				layers = New List(Of Layer) From {
					New Layer With {.Name = "Layer 1", .Nodes = scene.Nodes}
				}
			End If

			Dim totalNodeCount = layers.Sum(Function(l) If(l.Nodes, New List(Of ISdfNode)).Count)
			Dim nodePack As New List(Of Single)(Math.Max(0, totalNodeCount) * 10)
			Dim nodeFillColors As New List(Of UInteger)(Math.Max(0, totalNodeCount))
			Dim nodeStrokeColors As New List(Of UInteger)(Math.Max(0, totalNodeCount))
			Dim nodeStrokeEnabled As New List(Of Integer)(Math.Max(0, totalNodeCount))
			' layerNodeStarts and layerNodeCounts index into the flattened per-node arrays. For
			' layers of 3 and 2 nodes, the starts are {0,3}, the counts are {3,2}, and nodeOffset
			' ends at 5, the node count sent to the GPU.
			Dim layerNodeStarts As New List(Of Integer)(layers.Count)
			Dim layerNodeCounts As New List(Of Integer)(layers.Count)
			Dim layerTransforms As New List(Of Single)(layers.Count * 3)
			Dim layerBlendModes As New List(Of Integer)(layers.Count)
			Dim nodeOffset As Integer = 0
			For Each lyr In layers
				layerNodeStarts.Add(nodeOffset)
				Dim countForLayer As Integer = 0
				Dim nodes = If(lyr.Nodes, New List(Of ISdfNode)())
				For Each n In nodes
					' A circle or rect node packs ten floats: a type tag (0 circle, 1 rect), blend
					' op, center X and Y, size or radius, rotation, smooth K, carve offset and
					' corner radius. Slots a circle doesn't use are zero.
					If TypeOf n Is CircleNode Then
						Dim cn = CType(n, CircleNode)
						nodePack.AddRange(New Single() {0.0F, CSng(n.BlendOp), cn.Center.X, cn.Center.Y, cn.Radius, 0.0F, 0.0F, n.SmoothK, n.CarveOffset, 0.0F})
					ElseIf TypeOf n Is RectNode Then
						Dim rn = CType(n, RectNode)
						nodePack.AddRange(New Single() {1.0F, CSng(n.BlendOp), rn.Center.X, rn.Center.Y, rn.Size.X, rn.Size.Y, rn.RotationDegrees, n.SmoothK, n.CarveOffset, rn.Radius})
					End If
					nodeFillColors.Add(PackColor(n.FillColor))
					nodeStrokeColors.Add(PackColor(n.StrokeColor))
					nodeStrokeEnabled.Add(If(n.StrokeEnabled, 1, 0))
					countForLayer += 1
				Next
				nodeOffset += countForLayer
				layerNodeCounts.Add(countForLayer)
				' Three floats per layer: translation X, translation Y and rotation in degrees.
				layerTransforms.Add(lyr.Transform.Translation.X)
				layerTransforms.Add(lyr.Transform.Translation.Y)
				layerTransforms.Add(lyr.Transform.RotationDegrees)
				layerBlendModes.Add(CInt(lyr.BlendMode))
			Next

			' Clamped so the pixel-sized effect widths below can be divided into world units. A 16
			' px glow at zoom 2 becomes 8. Shadow offsets are passed on in pixels.
			Dim zoomAbs = Math.Max(0.0001F, viewport.Zoom)
			Dim fillPacked = PackColor(settings.FillColor)
			Dim strokePacked = PackColor(settings.StrokeColor)
			Dim backgroundPacked = PackColor(settings.Background)

			' Each effect is one eight-float record whose first value tags its kind: 1 shadow, 2
			' outer glow, 3 inner glow.
			Dim effectsPack As New List(Of Single)()

			If settings.ShadowEnabled Then
				Dim sr = settings.ShadowColor.R / 255.0F
				Dim sg = settings.ShadowColor.G / 255.0F
				Dim sb = settings.ShadowColor.B / 255.0F
				effectsPack.AddRange(New Single() {1.0F, settings.ShadowOffsetXPx, settings.ShadowOffsetYPx, settings.ShadowSoftnessPx / zoomAbs, settings.ShadowOpacity, sr, sg, sb})
			End If

			If settings.GlowEnabled Then
				Dim gr = settings.GlowColor.R / 255.0F
				Dim gg = settings.GlowColor.G / 255.0F
				Dim gb = settings.GlowColor.B / 255.0F
				effectsPack.AddRange(New Single() {2.0F, settings.GlowWidthPx / zoomAbs, settings.GlowIntensity, gr, gg, gb, 0.0F, 0.0F})
			End If

			If settings.InnerGlowEnabled Then
				Dim irg = settings.InnerGlowColor.R / 255.0F
				Dim ig = settings.InnerGlowColor.G / 255.0F
				Dim ib = settings.InnerGlowColor.B / 255.0F
				effectsPack.AddRange(New Single() {3.0F, settings.InnerGlowWidthPx / zoomAbs, settings.InnerGlowIntensity, irg, ig, ib, 0.0F, 0.0F})
			End If

			' With no effect enabled, a glow record with zero width and intensity is added so the
			' effects array is never empty.
			If effectsPack.Count = 0 Then
				effectsPack.AddRange(New Single() {2.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F})
			End If

			Dim gpuPixels = _gpu.RenderPacked(
                    nodePack.ToArray(), nodeOffset, nodeFillColors.ToArray(), nodeStrokeColors.ToArray(), nodeStrokeEnabled.ToArray(), layerNodeStarts.ToArray(), layerNodeCounts.ToArray(), layerTransforms.ToArray(), layerBlendModes.ToArray(), layers.Count, w, h, viewport.Zoom, viewport.Offset.X, viewport.Offset.Y, paddingWorld, settings.FillEnabled, settings.StrokeEnabled, settings.StrokeWidth, fillPacked, strokePacked, backgroundPacked, effectsPack.ToArray())

			' The result must hold exactly one value per pixel. Otherwise the bitmap is just
			' filled with the background color and the backend is reported as Cpu.
			If gpuPixels Is Nothing OrElse gpuPixels.Length <> w * h Then
				FillBackground(target, settings.Background)
				_lastBackend = RenderBackend.Cpu
				Return
			End If

			target.Lock()
			Try
				' BlockCopy reinterprets the unsigned ARGB bits as signed integers, four bytes per
				' pixel, so Marshal.Copy can write them into the locked back buffer.
				Dim signedPixels = New Integer(gpuPixels.Length - 1) {}
				Buffer.BlockCopy(gpuPixels, 0, signedPixels, 0, gpuPixels.Length * 4)
				System.Runtime.InteropServices.Marshal.Copy(signedPixels, 0, target.BackBuffer, signedPixels.Length)
				' Marking the whole bitmap dirty makes WPF present the new frame. Unlock sits in
				' Finally so a failed copy cannot leave the bitmap locked.
				target.AddDirtyRect(New Int32Rect(0, 0, w, h))
			Finally
				target.Unlock()
			End Try

			_lastBackend = RenderBackend.Gpu
			_lastGpuError = Nothing
		Catch ex As Exception
			_lastGpuError = ex.ToString()
			_lastBackend = RenderBackend.Cpu
		End Try
	End Sub

	''' <summary>
	''' Packs the color as 0xAARRGGBB. Colors.Gold (255, 255, 215, 0) becomes 0xFFFFD700.
	''' </summary>
	Private Shared Function PackColor(col As Color) As UInteger
		Return (CUInt(col.A) << 24) Or (CUInt(col.R) << 16) Or (CUInt(col.G) << 8) Or CUInt(col.B)
	End Function
End Class
