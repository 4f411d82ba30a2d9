' Edits a Date as text split into numeric fields, one for each run of d, M, y, H, m, s or f
' letters in Format, and each field is stepped, typed or wrapped on its own. Setting Format parses
' those runs into FormatChamps entries. CalculerFormatChamps then copies the date's parts and
' bounds into them, AfficherTexte renders and measures the text, and SelectionnerChamps highlights
' the field at _Index. Input handlers change the selected field's Nombre, then CalculerValeur
' wraps it into range, rebuilds _Valeur, redraws and raises ValueChanged.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports Syvivex.Fonctions.API

Namespace Controles
	Public Class DateTimeControl
		Inherits DomainUpDown
		''' <summary>
		''' One editable run of the format: its letter, its start and length in the text, its
		''' current number, and the inclusive bounds used for wrap-around.
		''' </summary>
		Private Class FormatChamps
			Public Format As Char
			Public IndexDebut As Integer
			Public Taille As Integer

			Public Nombre As Integer
			Public NombreMin As Integer
			Public NombreMax As Integer

			Public Sub New(Format As Char, IndexDebut As Integer, Taille As Integer)
				Me.Format = Format
				Me.IndexDebut = IndexDebut
				Me.Taille = Taille

				Nombre = 0
				NombreMin = 0
				NombreMax = 0
			End Sub

		End Class
		Private _Format As String
		Private _FormatChamps As New List(Of FormatChamps)
		Private _Index As Integer

		Private _Valeur As Date
		''' <summary>
		''' Right edge of each rendered prefix: entry i is the width of the text up to and including
		''' character i. MesurerLargeurCaracteres fills it and OnMouseDown reads it.
		''' </summary>
		Private _LargeurCaracteres As Single()
		''' <summary>
		''' When set, the next typed digit replaces the selected field instead of being appended to
		''' it. It is set on focus and whenever the selected field changes.
		''' </summary>
		Private _ResetNombreSaisie As Boolean
		Private _LectureSeule As Boolean
		''' <summary>
		''' Set by UpButton and DownButton and cleared in OnMouseUp. While it is set, OnMouseDown
		''' does not pick a field from the click position.
		''' </summary>
		Private _ClicBouton As Boolean
		''' <summary>
		''' Raised only from CalculerValeur, when input changes the date; assigning Value does not
		''' raise it.
		''' </summary>
		Public Event ValueChanged(sender As Object, e As EventArgs)
		Public Property DoubleBuffered As Boolean
			Get
				Return MyBase.DoubleBuffered
			End Get
			Set(value As Boolean)
				MyBase.DoubleBuffered = value
			End Set
		End Property
		<Browsable(False)>
		Public Property InterceptArrowKeys As Boolean
			Get
				Return MyBase.InterceptArrowKeys
			End Get
			Set(value As Boolean)

			End Set
		End Property
		<Browsable(False)>
		Public Shadows Property Items As DomainUpDown.DomainUpDownItemCollection
			Get
				Return MyBase.Items
			End Get
			Set(value As DomainUpDown.DomainUpDownItemCollection)

			End Set
		End Property
		<Browsable(False)>
		Public Overrides Property Text As String
			Get
				Return MyBase.Text
			End Get
			Set(value As String)
				MyBase.Text = value
			End Set
		End Property
		Public Property Format As String
			Get
				Return _Format
			End Get
			Set(NouvelleValeur As String)
				_Format = NouvelleValeur
				' The order matters: fields are parsed from the new format and filled from the
				' current value, then the text is rendered and measured before a field is
				' highlighted.
				InitialiserFormatChamps()
				CalculerFormatChamps()
				AfficherTexte()
				SelectionnerChamps()
			End Set
		End Property
		<Browsable(False)>
		Public Property Value As Date
			Get
				Return _Valeur
			End Get
			Set(NouvelleValeur As Date)
				_Valeur = NouvelleValeur
				CalculerFormatChamps()
				AfficherTexte()
				SelectionnerChamps()
			End Set
		End Property
		Public Shadows Property [ReadOnly] As Boolean
			Get
				Return _LectureSeule
			End Get
			Set(NouvelleValeur As Boolean)
				' The base edit is always left writable; read-only behaviour comes from the
				' handlers and SelectionnerChamps checking _LectureSeule.
				MyBase.ReadOnly = False
				_LectureSeule = NouvelleValeur
			End Set
		End Property

		Public Sub New()
			MyBase.DoubleBuffered = False
			MyBase.InterceptArrowKeys = False
			' The child at index 1 gets a default cursor and forwards mouse moves to
			' MouseMoveZoneTexte, so dragging over it keeps a whole field selected.
			Controls(1).Cursor = Cursors.Default
			AddHandler Controls(1).MouseMove, AddressOf MouseMoveZoneTexte

			_Valeur = Date.MinValue
			_Index = 0
			_ResetNombreSaisie = False
			_ClicBouton = False
			' Assigned last because the Format setter renders and selects using _Valeur and the
			' flags. The default format gives seven fields, for example dd at 0 with length 2 and
			' yyyy at 10 with length 4.
			Format = "dd / MM / yyyy    HH : mm : ss . fff"
		End Sub

		''' <summary>
		''' A run of field letters forms one field, typed by its first letter. Any other unescaped
		''' character, or the end of the string, closes the run, while a character after a backslash
		''' neither counts nor closes it. For example, "dd / MM" gives d at 0 with length 2 and M at
		''' 5 with length 2.
		''' </summary>
		Private Sub InitialiserFormatChamps()
			Dim i As Integer, IndiceDebut As Integer = -1, Taille As Integer = 0, Format As Char
			_FormatChamps.Clear()

			For i = 0 To _Format.Length - 1
				Dim FinChamp As Boolean = False

				If i = 0 OrElse _Format(i - 1) <> "\"c Then
					If _Format(i) = "d"c OrElse _Format(i) = "M"c OrElse _Format(i) = "y"c OrElse _Format(i) = "H"c OrElse _Format(i) = "m"c OrElse _Format(i) = "s"c OrElse _Format(i) = "f"c Then
						Taille += 1

						If IndiceDebut = -1 Then
							Format = _Format(i)
							IndiceDebut = i
						End If
					Else
						FinChamp = True
					End If
				End If

				If FinChamp OrElse i = _Format.Length - 1 Then
					If IndiceDebut <> -1 Then _FormatChamps.Add(New FormatChamps(Format, IndiceDebut, Taille))
					IndiceDebut = -1
					Taille = 0
				End If
			Next
		End Sub
		''' <summary>
		''' Copies each part of _Valeur into its field and sets its bounds. The day maximum follows
		''' the current month and year, for example 29 for February 2024.
		''' </summary>
		Private Sub CalculerFormatChamps()
			For i = 0 To _FormatChamps.Count - 1
				If _FormatChamps(i).Format = "d"c Then
					_FormatChamps(i).Nombre = _Valeur.Day
					_FormatChamps(i).NombreMin = 1
					_FormatChamps(i).NombreMax = Date.DaysInMonth(_Valeur.Year, _Valeur.Month)
				ElseIf _FormatChamps(i).Format = "M"c Then
					_FormatChamps(i).Nombre = _Valeur.Month
					_FormatChamps(i).NombreMin = 1
					_FormatChamps(i).NombreMax = 12
				ElseIf _FormatChamps(i).Format = "y"c Then
					_FormatChamps(i).Nombre = _Valeur.Year
					_FormatChamps(i).NombreMin = 1
					_FormatChamps(i).NombreMax = 9999
				ElseIf _FormatChamps(i).Format = "H"c Then
					_FormatChamps(i).Nombre = _Valeur.Hour
					_FormatChamps(i).NombreMin = 0
					_FormatChamps(i).NombreMax = 23
				ElseIf _FormatChamps(i).Format = "m"c Then
					_FormatChamps(i).Nombre = _Valeur.Minute
					_FormatChamps(i).NombreMin = 0
					_FormatChamps(i).NombreMax = 59
				ElseIf _FormatChamps(i).Format = "s"c Then
					_FormatChamps(i).Nombre = _Valeur.Second
					_FormatChamps(i).NombreMin = 0
					_FormatChamps(i).NombreMax = 59
				ElseIf _FormatChamps(i).Format = "f"c Then
					' Sub-second ticks are scaled to the field's digit count: with fff the divisor
					' is 10000, so 1234567 ticks give 123, and the maximum is 999.
					_FormatChamps(i).Nombre = CInt((_Valeur.TimeOfDay.Ticks Mod 10000000) \ (10000000 \ CInt(10 ^ _FormatChamps(i).Taille)))
					_FormatChamps(i).NombreMin = 0
					_FormatChamps(i).NombreMax = CInt(10 ^ _FormatChamps(i).Taille - 1)
				End If
			Next
		End Sub
		''' <summary>
		''' Applies the fields back to the date in text order, setting each part by adding its
		''' difference from the current part. A number past a bound wraps to the other bound with no
		''' carry, so month 13 becomes 1 in the same year.
		''' </summary>
		Private Sub CalculerValeur()
			Dim i As Integer, v As Integer
			Dim OldDate As Date = _Valeur

			For i = 0 To _FormatChamps.Count - 1
				If _FormatChamps(i).Nombre < _FormatChamps(i).NombreMin Then
					_FormatChamps(i).Nombre = _FormatChamps(i).NombreMax
				ElseIf _FormatChamps(i).Nombre > _FormatChamps(i).NombreMax Then
					_FormatChamps(i).Nombre = _FormatChamps(i).NombreMin
				End If
				If _FormatChamps(i).Format = "d"c Then
					' The day is set before the month in "dd/MM". AddMonths then clamps it, so Jan
					' 31 moved to February ends on Feb 28 or 29. In "MM/dd" the month comes first,
					' so the day is clamped to the new month's length here.
					_Valeur = _Valeur.AddDays(Math.Min(_FormatChamps(i).Nombre, Date.DaysInMonth(_Valeur.Year, _Valeur.Month)) - _Valeur.Day)
				ElseIf _FormatChamps(i).Format = "M"c Then
					_Valeur = _Valeur.AddMonths(_FormatChamps(i).Nombre - _Valeur.Month)
				ElseIf _FormatChamps(i).Format = "y"c Then
					_Valeur = _Valeur.AddYears(_FormatChamps(i).Nombre - _Valeur.Year)
				ElseIf _FormatChamps(i).Format = "H"c Then
					_Valeur = _Valeur.AddHours(_FormatChamps(i).Nombre - _Valeur.Hour)
				ElseIf _FormatChamps(i).Format = "m"c Then
					_Valeur = _Valeur.AddMinutes(_FormatChamps(i).Nombre - _Valeur.Minute)
				ElseIf _FormatChamps(i).Format = "s"c Then
					_Valeur = _Valeur.AddSeconds(_FormatChamps(i).Nombre - _Valeur.Second)
				ElseIf _FormatChamps(i).Format = "f"c Then
					' With fff, 123 becomes 1230000 ticks; the date's current sub-second ticks are
					' subtracted so that only that part changes.
					v = _FormatChamps(i).Nombre * (10000000 \ CInt(10 ^ _FormatChamps(i).Taille))
					_Valeur = _Valeur.AddTicks(v - _Valeur.Ticks Mod 10000000)
				End If
			Next

			' A month or year change can alter the day maximum or clamp the day, so the fields are
			' refilled from the new date.
			If _Valeur.Month <> OldDate.Month OrElse _Valeur.Year <> OldDate.Year Then CalculerFormatChamps()

			AfficherTexte()
			SelectionnerChamps()

			If _Valeur <> OldDate Then RaiseEvent ValueChanged(Me, New EventArgs)
		End Sub
		Private Sub AfficherTexte()
			MyBase.Text = _Valeur.ToString(_Format)
			MesurerLargeurCaracteres()
		End Sub
		Private Sub MesurerLargeurCaracteres()
			ReDim _LargeurCaracteres(MyBase.Text.Length - 1)

			Dim g As Graphics = CreateGraphics()
			g.TextRenderingHint = TextRenderingHint.AntiAlias
			Dim StringFormat As New StringFormat(StringFormat.GenericTypographic)
			StringFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

			For i = 0 To _LargeurCaracteres.Length - 1
				_LargeurCaracteres(i) = g.MeasureString(MyBase.Text.Substring(0, i + 1), Font, Width, StringFormat).Width
			Next

			g.Dispose()
			StringFormat.Dispose()
		End Sub
		''' <summary>
		''' Wraps _Index around both ends, so -1 goes to the last field and Count goes to 0, then
		''' selects that field's span. In read-only mode the selection is emptied instead.
		''' </summary>
		Private Sub SelectionnerChamps()
			If Not _LectureSeule Then
				If _Index < 0 Then
					_Index = _FormatChamps.Count - 1
				ElseIf _Index > _FormatChamps.Count - 1 Then
					_Index = 0
				End If

				If _FormatChamps.Count = 0 Then Return

				Me.Select(_FormatChamps(_Index).IndexDebut, _FormatChamps(_Index).Taille)
			Else
				Me.Select(0, 0)
			End If
		End Sub
		Protected Overrides Sub OnGotFocus(e As EventArgs)
			_ResetNombreSaisie = True
			HideCaret(Controls(1).Handle)
			MyBase.OnGotFocus(e)
		End Sub
		Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
			If Not _LectureSeule Then
				If e.Delta > 0 Then
					_FormatChamps(_Index).Nombre += 1
				Else
					_FormatChamps(_Index).Nombre -= 1
				End If
				CalculerValeur()
			End If

			HideCaret(Controls(1).Handle)
			' UpDownBase is not called: it would step the field again through UpButton/DownButton.
		End Sub
		Private Sub MouseMoveZoneTexte(sender As Object, e As MouseEventArgs)
			If MouseButtons <> MouseButtons.None Then
				SelectionnerChamps()
				HideCaret(Controls(1).Handle)
			End If
		End Sub
		Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
			If MouseButtons <> MouseButtons.None Then
				SelectionnerChamps()
				HideCaret(Controls(1).Handle)
			End If

			MyBase.OnMouseMove(e)
		End Sub
		Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
			If Not _LectureSeule AndAlso Not _ClicBouton Then
				Dim i As Integer
				Dim Index As Integer = 0, OldIndex As Integer = _Index

				' Finds the character under the pointer: the first one whose right edge reaches
				' e.X, or the text length if the click is past the end.
				While Index < _LargeurCaracteres.Length AndAlso e.X > _LargeurCaracteres(Index)
					Index += 1
				End While

				i = 0
				' Takes the first field whose start plus length reaches that character, so a click
				' on a separator selects the following field. On the '/' at 8 in the default
				' format, MM ends at 7, so yyyy is chosen. Past every field, i equals Count and
				' wraps to 0.
				While i < _FormatChamps.Count AndAlso Index > _FormatChamps(i).IndexDebut + _FormatChamps(i).Taille
					i += 1
				End While

				_Index = i

				If OldIndex <> _Index Then _ResetNombreSaisie = True
				SelectionnerChamps()
			End If

			HideCaret(Controls(1).Handle)
			MyBase.OnMouseDown(e)
		End Sub
		Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
			_ClicBouton = False
			SelectionnerChamps()
			HideCaret(Controls(1).Handle)
			MyBase.OnMouseUp(mevent)
		End Sub
		Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
			If Not _LectureSeule Then
				' Digits are left for OnKeyPress. Every other key is consumed here, including keys
				' with no action below, so none reaches the edit box as text.
				If e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9 OrElse e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9 Then
					e.Handled = False
				Else
					If e.KeyCode = Keys.Up Then
						_FormatChamps(_Index).Nombre += 1
						CalculerValeur()
					ElseIf e.KeyCode = Keys.Down Then
						_FormatChamps(_Index).Nombre -= 1
						CalculerValeur()
					ElseIf e.KeyCode = Keys.Delete Then
						_FormatChamps(_Index).Nombre = _FormatChamps(_Index).NombreMin
						CalculerValeur()
					ElseIf e.KeyCode = Keys.Back Then
						_FormatChamps(_Index).Nombre = _FormatChamps(_Index).NombreMin
						CalculerValeur()
						_Index -= 1
						SelectionnerChamps()
						_ResetNombreSaisie = True
					ElseIf e.KeyCode = Keys.Left Then
						_Index -= 1
						SelectionnerChamps()
						_ResetNombreSaisie = True
					ElseIf e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Space Then
						_Index += 1
						SelectionnerChamps()
						_ResetNombreSaisie = True
					End If

					e.Handled = True
					e.SuppressKeyPress = True
				End If
			End If

			MyBase.OnKeyDown(e)
		End Sub
		Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
			If Not _LectureSeule Then
				Dim c As Integer

				' Only a single digit character parses. Any other character is still marked
				' handled below, so the edit box never inserts it.
				If Integer.TryParse(e.KeyChar, c) Then
					With _FormatChamps(_Index)
						' Keeps the last Taille-1 digits and appends the new one. For a month, 1
						' then 2 gives 12, and a following 3 gives 23, which is above 12 and so
						' becomes 3. A lone 0 in d, M or y wraps to NombreMax, and the next digit
						' starts the field again, so 0 then 5 gives 5.
						.Nombre = (.Nombre Mod CInt(10 ^ (.Taille - 1))) * 10 + c
						If _ResetNombreSaisie OrElse .Nombre > .NombreMax Then .Nombre = c
					End With

					_ResetNombreSaisie = (_FormatChamps(_Index).Nombre = 0)
					CalculerValeur()
				End If

				e.Handled = True
			End If

			MyBase.OnKeyPress(e)
		End Sub
		Public Overrides Sub UpButton()
			If Not _LectureSeule Then
				_ClicBouton = True
				_FormatChamps(_Index).Nombre += 1
				CalculerValeur()
			End If

			HideCaret(Controls(1).Handle)
		End Sub
		Public Overrides Sub DownButton()
			If Not _LectureSeule Then
				_ClicBouton = True
				_FormatChamps(_Index).Nombre -= 1
				CalculerValeur()
			End If

			HideCaret(Controls(1).Handle)
		End Sub
	End Class
End Namespace
