' The wait window of WARTE and WARTE_MIT_HINWEIS (007_OBNOLOR; 010_MCEXT links this same file):
' a modeless, top-most window that WaitForm shows or closes, returning at once. It runs its own
' message loop on a thread of its own, so it stays drawn while the script host works on.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

Friend Class Warte
	Inherits Form

	Private Shared _window As Warte
	Private Shared ReadOnly _lock As New Object

	''' <summary>
	''' show: True shows the window (a shown one is replaced), False closes it.
	''' progressBar: "0" hides the moving bar under the text; any other value shows it.
	''' text: the hint text ("" shows "Bitte warten ...").
	''' fontSize: the text's font size in pixels (12, 14, 18 ...); 0 or less keeps the standard font.
	''' backColor, foreColor: colour of the hint bar and of its text, by name (GREEN, YELLOW, RED ...)
	''' or as #rrggbb; "" or an unknown name keeps the system colour.
	''' </summary>
	Public Shared Sub WaitForm(ByVal show As Boolean, ByVal progressBar As String, ByVal text As String,
							   ByVal fontSize As Integer, ByVal backColor As String, ByVal foreColor As String)
		SyncLock _lock
			If _window IsNot Nothing Then
				Dim shown As Warte = _window
				_window = Nothing
				If Not shown.IsDisposed Then shown.Invoke(New MethodInvoker(AddressOf shown.Close))
			End If
			If Not show Then Return

			Dim ready As New ManualResetEvent(False)
			Dim failure As Exception = Nothing
			Dim uiThread As New Thread(
				Sub()
					Try
						Dim window As New Warte(progressBar <> "0", text, fontSize, backColor, foreColor)
						AddHandler window.Shown, Sub() ready.Set()
						_window = window
						Application.Run(window)
					Catch ex As Exception
						failure = ex
						_window = Nothing
						ready.Set()
					End Try
				End Sub)
			uiThread.IsBackground = True
			uiThread.SetApartmentState(ApartmentState.STA)
			uiThread.Start()
			ready.WaitOne(10000)
			If failure IsNot Nothing Then Throw failure
		End SyncLock
	End Sub

	Private Sub New(ByVal withBar As Boolean, ByVal hintText As String, ByVal fontSize As Integer,
					ByVal barColor As String, ByVal textColor As String)
		FormBorderStyle = FormBorderStyle.None
		StartPosition = FormStartPosition.CenterScreen
		TopMost = True
		ShowInTaskbar = False
		Me.Text = "Bitte warten"
		Padding = New Padding(12)

		Dim hint As New Label With {
			.Text = If(hintText = "", "Bitte warten ...", hintText),
			.AutoSize = True,
			.Dock = DockStyle.Top,
			.Padding = New Padding(0, 0, 0, 8)}
		If fontSize > 0 Then hint.Font = New Font(Font.FontFamily, fontSize, FontStyle.Regular, GraphicsUnit.Pixel)
		BackColor = ColorOf(barColor, BackColor)
		hint.ForeColor = ColorOf(textColor, hint.ForeColor)

		Dim size As Size = TextRenderer.MeasureText(hint.Text, hint.Font)
		Dim width As Integer = Math.Max(260, size.Width + 40)
		Dim height As Integer = size.Height + 32
		If withBar Then
			Dim bar As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Bottom, .Height = 16}
			Controls.Add(bar)
			height += 24
		End If
		Controls.Add(hint)
		ClientSize = New Size(width, height)
	End Sub

	''' <summary>The window doesn't take the focus from the program that works.</summary>
	Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
		Get
			Return True
		End Get
	End Property

	Private Shared Function ColorOf(ByVal name As String, ByVal standard As Color) As Color
		If String.IsNullOrWhiteSpace(name) Then Return standard
		Try
			Dim found As Color = ColorTranslator.FromHtml(name.Trim())
			Return If(found.IsEmpty OrElse found.A = 0, standard, found)
		Catch ex As Exception
			Return standard
		End Try
	End Function
End Class
