' Extends the flow panel with an optional two-colour linear gradient background and a selectable
' border. The colour and gradient setters only invalidate the panel for a repaint. The border
' setter recreates the window handle so that CreateParams is read again with the new style bits.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Controles
	Public Class FlowLayoutPanel
		Inherits System.Windows.Forms.FlowLayoutPanel
		Private _Couleur1 As Color = Color.Gainsboro
		Private _Couleur2 As Color = Color.Silver
		Private _UtiliserDegrade As Boolean = False
		Private _Degrade As LinearGradientMode = LinearGradientMode.Vertical
		Private _BorderStyle As BorderStyle
		Public Shadows Property DoubleBuffered As Boolean
			Get
				Return MyBase.DoubleBuffered
			End Get
			Set(value As Boolean)
				MyBase.DoubleBuffered = value
			End Set
		End Property
		Public Property Couleur1 As Color
			Get
				Return _Couleur1
			End Get
			Set(Value As Color)
				_Couleur1 = Value
				Invalidate()
			End Set
		End Property
		Public Property Couleur2 As Color
			Get
				Return _Couleur2
			End Get
			Set(Value As Color)
				_Couleur2 = Value
				Invalidate()
			End Set
		End Property
		Public Property UtiliserDegrade As Boolean
			Get
				Return _UtiliserDegrade
			End Get
			Set(Value As Boolean)
				_UtiliserDegrade = Value
				Invalidate()
			End Set
		End Property
		Public Property Degrade As LinearGradientMode
			Get
				Return _Degrade
			End Get
			Set(Value As LinearGradientMode)
				_Degrade = Value
				Invalidate()
			End Set
		End Property
		Public Property BorderStyle As BorderStyle
			Get
				Return _BorderStyle
			End Get
			Set(Value As BorderStyle)
				_BorderStyle = Value
				' Styles from CreateParams take effect only when the handle is created, hence the
				' recreation here.
				RecreateHandle()
				Invalidate()
			End Set
		End Property
		Protected Overrides ReadOnly Property CreateParams As CreateParams
			Get
				Dim cp As CreateParams = MyBase.CreateParams

				' FixedSingle adds a window style bit and Fixed3D adds an extended style bit; None
				' leaves both unchanged.
				Select Case _BorderStyle
					Case BorderStyle.FixedSingle
						cp.Style = cp.Style Or &H800000
					Case BorderStyle.Fixed3D
						cp.ExStyle = cp.ExStyle Or &H20000
				End Select

				Return cp
			End Get
		End Property

		Public Sub New()
			MyBase.DoubleBuffered = False
		End Sub
		Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
			' The gradient is drawn only when it is enabled and the panel is larger than one pixel
			' in each direction; otherwise the area is cleared to BackColor. The base background
			' painting is not called in either case.
			If _UtiliserDegrade AndAlso Width > 1 AndAlso Height > 1 Then
				Dim Rectangle As New Rectangle(0, 0, Width, Height)
				Dim PinceauDegrade As New LinearGradientBrush(Rectangle, _Couleur1, _Couleur2, _Degrade)

				pevent.Graphics.FillRectangle(PinceauDegrade, Rectangle)
				PinceauDegrade.Dispose()
			Else
				pevent.Graphics.Clear(BackColor)
			End If
		End Sub
	End Class
End Namespace
