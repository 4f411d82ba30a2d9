' Lists every installed font family that has a regular style and draws each name itself, either in
' that family's typeface scaled to the item height or in the control's own font. Drawing goes
' through GDI text rendering or GDI+, depending on UtiliserGDI. _MenuDeroule follows whether the
' drop-down is open, so WndProc can drop message &H20A while the list is closed. Changing
' UtiliserPoliceControl rebuilds the list.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Controles
	Public Class FontComboBox
		Inherits System.Windows.Forms.ComboBox
		Private _MenuDeroule As Boolean
		Private _UtiliserPoliceControl As Boolean
		Private _UtiliserGdi As Boolean
		Public Shadows Property DoubleBuffered As Boolean
			Get
				Return MyBase.DoubleBuffered
			End Get
			Set(value As Boolean)
				MyBase.DoubleBuffered = value
			End Set
		End Property
		''' <summary>
		''' The getter always reports owner-draw fixed, matching the constructor, and assignments
		''' are ignored. DropDownStyle below works the same way with DropDownList.
		''' </summary>
		<Browsable(False)>
		Public Shadows Property DrawMode As DrawMode
			Get
				Return Windows.Forms.DrawMode.OwnerDrawFixed
			End Get
			Set(value As DrawMode)

			End Set
		End Property
		<Browsable(False)>
		Public Shadows Property DropDownStyle As ComboBoxStyle
			Get
				Return ComboBoxStyle.DropDownList
			End Get
			Set(value As ComboBoxStyle)

			End Set
		End Property
		Public Property UtiliserPoliceControl As Boolean
			Get
				Return _UtiliserPoliceControl
			End Get
			Set(value As Boolean)
				_UtiliserPoliceControl = value
				ChargerPolices()
			End Set
		End Property
		Public Property UtiliserGDI As Boolean
			Get
				Return _UtiliserGdi
			End Get
			Set(value As Boolean)
				_UtiliserGdi = value
				Invalidate()
			End Set
		End Property

		Public Sub New()
			MyBase.DoubleBuffered = False
			MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
			MyBase.DropDownStyle = ComboBoxStyle.DropDownList

			_MenuDeroule = False
			_UtiliserGdi = True
			_UtiliserPoliceControl = False

			ChargerPolices()
		End Sub

		Private Sub ChargerPolices()
			Dim l As New List(Of String), FontFamily As FontFamily, Selection As Object = SelectedItem

			Items.Clear()

			' Families without a regular style are skipped, since every item is drawn with
			' FontStyle.Regular.
			For Each FontFamily In FontFamily.Families
				If FontFamily.IsStyleAvailable(FontStyle.Regular) Then l.Add(FontFamily.Name)
			Next

			Items.AddRange(l.ToArray)
			' At least one family must qualify, or selecting index 0 fails on an empty list. A font
			' already chosen stays selected.
			If Selection IsNot Nothing AndAlso Items.Contains(Selection) Then SelectedItem = Selection Else SelectedIndex = 0
		End Sub
		Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
			Dim PoliceTexte As String, Font As Font = Nothing
			Dim SolidBrush As SolidBrush = Nothing, Hauteur As Single, StringFormat As StringFormat = Nothing

			e.DrawBackground()
			e.DrawFocusRectangle()

			' Any drawing error is swallowed, and Finally still disposes whatever font, brush and
			' format were created.
			Try
				If e.Index <> -1 Then
					PoliceTexte = Items(e.Index).ToString

					If Not _UtiliserPoliceControl Then
						Font = New Font(PoliceTexte, Me.Font.Size, FontStyle.Regular)
					Else
						Font = New Font(Me.Font.Name, Me.Font.Size, FontStyle.Regular)
					End If

					If _UtiliserGdi Then
						' This first pass measures the name at the control's font size to learn
						' its rendered height.
						Hauteur = TextRenderer.MeasureText(PoliceTexte, Font).Height
					Else
						Hauteur = e.Graphics.MeasureString(PoliceTexte, Font).Height
					End If

					Font.Dispose()
					If Not _UtiliserPoliceControl Then
						' Scales the size by the item height over the measured height so the text
						' fits the row: size 9, row 15 and measured 18 give 7.5. With
						' UtiliserPoliceControl, the control's font is used unscaled.
						Font = New Font(PoliceTexte, Me.Font.Size * e.Bounds.Height / Hauteur, FontStyle.Regular)
					Else
						Font = New Font(Me.Font.Name, Me.Font.Size, FontStyle.Regular)
					End If

					If _UtiliserGdi Then
						Dim TextFormatFlags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter

						TextRenderer.DrawText(e.Graphics, PoliceTexte, Font, e.Bounds, ForeColor, TextFormatFlags)
					Else
						StringFormat = New StringFormat
						StringFormat.Alignment = StringAlignment.Near
						StringFormat.LineAlignment = StringAlignment.Center
						StringFormat.Trimming = StringTrimming.EllipsisCharacter
						StringFormat.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit

						SolidBrush = New SolidBrush(ForeColor)
						e.Graphics.DrawString(PoliceTexte, Font, SolidBrush, e.Bounds, StringFormat)
					End If
				End If
			Catch ex As Exception

			Finally
				If SolidBrush IsNot Nothing Then SolidBrush.Dispose()
				If Font IsNot Nothing Then Font.Dispose()
				If StringFormat IsNot Nothing Then StringFormat.Dispose()
			End Try

			' Raises the DrawItem event after the item has been drawn here.
			MyBase.OnDrawItem(e)
		End Sub
		Protected Overrides Sub OnDropDown(e As EventArgs)
			_MenuDeroule = True
			MyBase.OnDropDown(e)
		End Sub
		Protected Overrides Sub OnDropDownClosed(e As EventArgs)
			_MenuDeroule = False
			MyBase.OnDropDownClosed(e)
		End Sub
		Protected Overrides Sub WndProc(ByRef m As Message)
			' While the list is closed, this message returns without reaching the base procedure;
			' while it is open, the message is processed normally.
			If m.Msg = &H20A AndAlso Not _MenuDeroule Then Return
			MyBase.WndProc(m)
		End Sub
	End Class
End Namespace
