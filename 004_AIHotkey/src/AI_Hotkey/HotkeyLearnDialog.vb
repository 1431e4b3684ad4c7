' Shows a modal prompt that waits for one key press, optionally combined with Ctrl and/or Alt, and
' turns it into a TranscriptionHotkeyDefinition. The constructor builds the labels and a cancel
' button. ProcessCmdKey then intercepts every key and rejects unsupported or Shift-based
' combinations by updating the status label. On success it stores the result in SelectedHotkey and
' closes with OK, so callers should read SelectedHotkey only after an OK result.
Imports System.Windows.Forms
Imports BeltaNor

Namespace AI_Hotkey

Friend NotInheritable Class HotkeyLearnDialog
    Inherits Form

    Private ReadOnly StatusLabel As Label
    Private ReadOnly CancelButtonControl As Button

    ''' <summary>
    ''' Remains Nothing unless a key was accepted, so cancelling leaves it unset.
    ''' </summary>
    Public ReadOnly Property SelectedHotkey As TranscriptionHotkeyDefinition

    Public Sub New(currentHotkey As String)
        Text = "Aufnahmetaste lernen"
        ClientSize = New Drawing.Size(460, 190)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        BackColor = Color.FromArgb(60, 60, 64)
        ForeColor = Color.WhiteSmoke

        Dim InstructionLabel = New Label With {
            .AutoSize = False,
            .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = Color.PowderBlue,
            .Location = New Drawing.Point(20, 18),
            .Size = New Drawing.Size(420, 30),
            .Text = "Bitte Aufnahmetaste drücken"
        }

        Dim DetailLabel = New Label With {
            .AutoSize = False,
            .Font = New Drawing.Font("Segoe UI", 9),
            .Location = New Drawing.Point(20, 55),
            .Size = New Drawing.Size(420, 42),
            .Text = "Drücken Sie jetzt eine Taste oder eine Kombination mit STRG und/oder ALT." & Environment.NewLine &
                    "UMSCHALT bleibt für den Prompt-Modus reserviert."
        }

        ' Starts with the caller's current hotkey text, or "..." when that is blank, and is later
        ' overwritten with error messages or the learned key.
        StatusLabel = New Label With {
            .AutoSize = False,
            .BackColor = Color.FromArgb(125, 125, 140),
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Drawing.Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.White,
            .Location = New Drawing.Point(20, 108),
            .Size = New Drawing.Size(300, 34),
            .TextAlign = Drawing.ContentAlignment.MiddleCenter,
            .Text = If(String.IsNullOrWhiteSpace(currentHotkey), "...", currentHotkey)
        }

        CancelButtonControl = New Button With {
            .BackColor = Color.FromArgb(60, 60, 64),
            .DialogResult = DialogResult.Cancel,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.PowderBlue,
            .Location = New Drawing.Point(330, 108),
            .Size = New Drawing.Size(110, 34),
            .Text = "Abbrechen",
            .UseVisualStyleBackColor = False
        }
        ' Clicking the button closes the form through its Cancel DialogResult without touching
        ' SelectedHotkey.
        CancelButton = CancelButtonControl

        Controls.Add(InstructionLabel)
        Controls.Add(DetailLabel)
        Controls.Add(StatusLabel)
        Controls.Add(CancelButtonControl)
    End Sub

    ''' <summary>
    ''' Returns True for every key, so no key reaches the controls, and Enter or Space on the
    ''' focused button is treated as a hotkey candidate.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Splits the key data: Ctrl+Alt+F9 gives PressedKey F9 and Modifiers Control Or Alt.
        Dim PressedKey = keyData And Keys.KeyCode
        Dim Modifiers = keyData And Keys.Modifiers

        ' Only a bare Escape cancels, so Ctrl+Escape falls through and may be learned.
        If PressedKey = Keys.Escape AndAlso Modifiers = Keys.None Then
            DialogResult = DialogResult.Cancel
            Close()
            Return True
        End If

        ' A modifier pressed alone arrives as its own key code, and it is swallowed so the dialog
        ' keeps waiting for the main key of the combination.
        If PressedKey = Keys.ControlKey OrElse PressedKey = Keys.ShiftKey OrElse PressedKey = Keys.Menu Then
            Return True
        End If

        Dim LearnedHotkey As TranscriptionHotkeyDefinition = Nothing
        If Not TranscriptionHotkey.TryCreate(PressedKey, Modifiers, LearnedHotkey) Then
            StatusLabel.Text = "Taste nicht unterstützt"
            Return True
        End If

        ' Checked after creation, so a Shift combination that TryCreate accepts is still refused
        ' here.
        If TranscriptionHotkey.UsesShift(LearnedHotkey) Then
            StatusLabel.Text = "UMSCHALT ist für den Prompt-Modus reserviert"
            Return True
        End If

        _SelectedHotkey = LearnedHotkey
        StatusLabel.Text = LearnedHotkey.DisplayText
        DialogResult = DialogResult.OK
        Close()
        Return True
    End Function

End Class

End Namespace
