' These routines send SMTP mail and show two borderless, always-on-top modal picker dialogs: one
' with a drop-down list and one with a checklist. SENDMAIL reads its settings from a positional
' string array through GetParam and checks them in a fixed order. It builds a MailMessage and
' sends it with MailKit on port 465 and with System.Net.Mail's SmtpClient on any other port. Every
' failure becomes a single "ERR_nnn: text" string, and BuildFriendlySmtpError maps SMTP failures
' to German hints; success returns "". Both dialogs build a TableLayoutPanel layout and optionally
' apply a theme. Their button and key lambdas write a captured result string, which is returned
' after ShowDialog comes back.
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Data.SqlClient
Imports System.Security.Authentication
Imports System.Data.OleDb
Imports System.CodeDom.Compiler
Partial Public Class FRAMEWORK
    Private Function SENDMAIL(ByVal ParamList() As String) As String
        ' The positions in ParamList are fixed: 0 server, 1 user, 2 password, 3 port, 4 sender
        ' address, 5 sender name, 6 recipients, 7 subject, 8 body, 9 attachments, 10 CC, 11 BCC,
        ' 12 HTML flag. An array of 9 elements leaves positions 9 to 12 as "", which means no
        ' attachments, no CC or BCC, and a plain-text body.
        Dim MailServer As String = GetParam(ParamList, 0)
        Dim MailUser As String = GetParam(ParamList, 1)
        Dim MailPassword As String = GetParam(ParamList, 2)
        Dim MailPort As String = GetParam(ParamList, 3)
        Dim AbsenderEmail As String = GetParam(ParamList, 4)
        Dim AbsenderName As String = GetParam(ParamList, 5)
        Dim EmpfaengerEmail As String = GetParam(ParamList, 6)
        Dim Betreff As String = GetParam(ParamList, 7)
        Dim TextNachricht As String = GetParam(ParamList, 8)
        Dim AnhangList As String = GetParam(ParamList, 9)
        Dim CC As String = GetParam(ParamList, 10)
        Dim BCC As String = GetParam(ParamList, 11)
        Dim IsHtml As String = GetParam(ParamList, 12)

        ' The flag matching is case-insensitive after trimming, so " Yes " gives HTML. Any other
        ' value gives plain text, including "0", an empty string or an unknown word.
        Dim isHtmlBool As Boolean = {"1", "true", "ja", "yes", "y"}.Contains(If(IsHtml, "").Trim().ToLower())


        '--- Basic validations (so errors are deterministic) ---
        If String.IsNullOrWhiteSpace(MailServer) Then
            ' The checks run in field order and return on the first hit. If both server and user
            ' are empty, only ERR_001 is reported. Body, attachments, CC, BCC and the HTML flag
            ' are optional and are never checked here.
            Return "ERR_001: MailServer fehlt"
        End If
        If String.IsNullOrWhiteSpace(MailUser) Then
            Return "ERR_002: MailUser fehlt"
        End If
        If String.IsNullOrWhiteSpace(MailPassword) Then
            Return "ERR_003: MailPassword fehlt"
        End If
        If String.IsNullOrWhiteSpace(MailPort) Then
            Return "ERR_004: MailPort fehlt"
        End If
        If String.IsNullOrWhiteSpace(AbsenderEmail) Then
            Return "ERR_005: AbsenderEmail fehlt"
        End If
        If String.IsNullOrWhiteSpace(AbsenderName) Then
            Return "ERR_006: AbsenderName fehlt"
        End If
        If String.IsNullOrWhiteSpace(EmpfaengerEmail) Then
            Return "ERR_007: EmpfaengerEmail fehlt"
        End If
        If String.IsNullOrWhiteSpace(Betreff) Then
            Return "ERR_008: Betreff fehlt"
        End If

        Dim port As Integer
        ' TryParse only checks that the value is numeric. "587" passes, while "587a" or "" returns
        ' ERR_009 followed by the raw text.
        If Not Integer.TryParse(MailPort, port) Then
            Return "ERR_009: MailPort ungültig: " & MailPort
        End If

        ' Each exit inside the Try is either "" for success or an ERR string. Exceptions are
        ' sorted by type in the Catch blocks below instead of propagating to the caller.
        Try
            ' Force TLS 1.2 for modern SMTP providers
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' SecurityProtocol is a static, process-wide setting, so it also applies to later
            ' ServicePointManager-based connections in this process. The Using block disposes the
            ' message on every return path inside it, including the early ERR_030 return.
            Using message As New MailMessage()
                ' An invalid sender address makes the MailAddress constructor throw a
                ' FormatException. That exception reaches the ERR_040 handler with the library's
                ' own message.
                message.From = New MailAddress(AbsenderEmail.Trim(), AbsenderName.Trim())
                message.Subject = Betreff
                message.Body = If(TextNachricht, "")
                message.IsBodyHtml = isHtmlBool

                ' To / CC / BCC (strict: validate)
                AddAddresses(message.To, EmpfaengerEmail, "ERR_020: EmpfaengerEmail ungültig: ")
                ' Recipients are separated by semicolons. AddAddresses throws a FormatException
                ' whose message carries the ERR_020, ERR_021 or ERR_022 prefix and the first bad
                ' entry. Empty CC or BCC fields are skipped entirely.
                If Not String.IsNullOrWhiteSpace(CC) Then
                    AddAddresses(message.CC, CC, "ERR_021: CC ungültig: ")
                End If
                If Not String.IsNullOrWhiteSpace(BCC) Then
                    AddAddresses(message.Bcc, BCC, "ERR_022: BCC ungültig: ")
                End If

                ' Attachments (strict: file must exist)
                If Not String.IsNullOrWhiteSpace(AnhangList) Then
                    ' Paths are separated by semicolons and trimmed, and empty segments are
                    ' ignored. For example, "a.pdf; ;b.pdf" attaches two files. The first path
                    ' that does not exist stops the whole send with ERR_030, before any connection
                    ' is opened.
                    Dim parts = AnhangList.Split(";"c)
                    For Each p In parts
                        Dim filePath = p.Trim()
                        If filePath <> "" Then
                            If Not File.Exists(filePath) Then
                                Return "ERR_030: Anhang nicht gefunden: " & filePath
                            End If
                            message.Attachments.Add(New Attachment(filePath))
                        End If
                    Next
                End If

                ' System.Net.Mail's SmtpClient speaks only STARTTLS. Port 465 expects TLS from the
                ' first byte, so that mail goes through MailKit's client.
                If port = 465 Then
                    ' Exceptions from MailKit are wrapped in a new SmtpException that uses the
                    ' original as InnerException. Because of this, a SocketException raised by
                    ' MailKit is still recognised as a connection error. The wrapper's Message
                    ' equals the inner Message, so the technical text shows the same message
                    ' twice, joined by " | ".
                    Try
                        Using implicitSslClient As New MailKit.Net.Smtp.SmtpClient()
                            implicitSslClient.Timeout = 5000
                            implicitSslClient.Connect(MailServer.Trim(), port, MailKit.Security.SecureSocketOptions.SslOnConnect)
                            implicitSslClient.Authenticate(MailUser, MailPassword)
                            ' MimeKit converts the finished MailMessage, so recipients, body, HTML
                            ' flag and attachments set above are all carried over to the MailKit
                            ' send.
                            implicitSslClient.Send(MimeKit.MimeMessage.CreateFromMailMessage(message))
                            implicitSslClient.Disconnect(True)
                        End Using
                    Catch ex As Exception
                        ' MailKit's failures get the texts that SmtpClient's get below.
                        Return BuildFriendlySmtpError(New SmtpException(ex.Message, ex))
                    End Try
                    ' Success on port 465 returns here, so the SmtpClient block below never runs
                    ' for that port.
                    Return ""
                End If

                ' This path handles every port except 465. Errors from Send propagate to the outer
                ' Catch blocks as SmtpException or another exception type.
                Using client As New SmtpClient(MailServer.Trim(), port)
                    client.DeliveryMethod = SmtpDeliveryMethod.Network
                    client.UseDefaultCredentials = False
                    ' UseDefaultCredentials must be False before the explicit NetworkCredential is
                    ' assigned; otherwise the Windows login would be used instead.
                    client.Credentials = New NetworkCredential(MailUser, MailPassword)

                    ' Reasonable timeout in ms (5s)
                    client.Timeout = 5000

                    ' SSL/TLS
                    ' Common: 587 (STARTTLS), 465 (implicit SSL), 25/other (often no SSL)
                    client.EnableSsl = (port = 465 OrElse port = 587)

                    ' The timeout of 5000 ms applies to the synchronous Send. SSL is switched on
                    ' only for port 587 (465 was sent above). Any other port connects without it.
                    client.Send(message)
                End Using
            End Using

            ' An empty string is the only success value. Callers tell success from failure by
            ' checking for "", because every failure starts with "ERR_".
            Return ""

        Catch ex As FormatException
            ' Address errors from AddAddresses arrive here with their own prefix. An invalid CC of
            ' "x@" therefore returns "ERR_040: Adresse ungültig: ERR_021: CC ungültig: x@".
            Return "ERR_040: Adresse ungültig: " & ex.Message

        Catch ex As SmtpException
            ' Translate typical SMTP errors into user-friendly messages
            Return BuildFriendlySmtpError(ex)

        Catch ex As Exception
            ' Any other failure is returned with the raw exception message, for example I/O errors
            ' while opening an attachment.
            Return "ERR_199: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' This accessor never returns Nothing. It returns "" for a missing array, an index outside 0
    ''' to UBound(p), or a Nothing element. For example, GetParam({"a"}, 3) gives "".
    ''' </summary>
    Private Function GetParam(ByVal p() As String, ByVal idx As Integer) As String
        If p Is Nothing Then Return ""
        If idx < 0 OrElse idx > UBound(p) Then Return ""
        Return If(p(idx), "")
    End Function

    ''' <summary>
    ''' Each trimmed, non-empty segment of the list is added separately. The first entry that
    ''' MailAddressCollection.Add rejects stops processing, and the exception is rethrown as a
    ''' FormatException whose message is errPrefix plus that entry. Addresses added before the bad
    ''' one stay in the collection.
    ''' </summary>
    Private Sub AddAddresses(ByVal col As MailAddressCollection, ByVal addressList As String, ByVal errPrefix As String)
        Dim parts = addressList.Split(";"c)
        For Each item In parts
            Dim addr = item.Trim()
            If addr <> "" Then
                Try
                    ' Add parses the text into a MailAddress. Whatever it throws is caught by the
                    ' bare Catch, so the caller sees only the prefixed FormatException.
                    col.Add(addr)
                Catch
                    Throw New FormatException(errPrefix & addr)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first match wins: socket error, then SSL/TLS, then
    ''' authentication, then recipient, then size, then the status code. Every result starts with
    ''' ERR_100, so only the German hint tells the categories apart. The technical text is always
    ''' appended in brackets.
    ''' </summary>
    Private Function BuildFriendlySmtpError(ByVal ex As SmtpException) As String
        Dim fullMsg As String = ex.Message
        ' The inner message is appended because the outer SmtpException text is often generic,
        ' while the socket or TLS detail sits in the inner exception.
        If ex.InnerException IsNot Nothing Then
            fullMsg &= " | " & ex.InnerException.Message
        End If

        Dim friendly As String = "E-Mail konnte nicht gesendet werden."

        ' Connectivity / DNS / refused
        If TypeOf ex.InnerException Is SocketException Then
            ' Only a SocketException directly in InnerException counts here. One nested deeper
            ' falls through to the text checks.
            friendly = "Keine Verbindung zum Mailserver möglich. Bitte Netzwerk/Firewall prüfen (Port freigeben) " & "und Server/Port kontrollieren."
            Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
        End If

        ' SSL/TLS problems
        If fullMsg.ToLower().Contains("ssl") OrElse fullMsg.ToLower().Contains("tls") OrElse TypeOf ex.InnerException Is AuthenticationException Then
            ' This check runs before the authentication check. A message that mentions both "TLS"
            ' and "auth" is therefore reported as an encryption problem.
            friendly = "Verschlüsselung (SSL/TLS) fehlgeschlagen. Bitte Port/SSL prüfen (Empfehlung: Port 587 mit TLS/STARTTLS)."
            Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
        End If

        ' Auth problems
        Dim msgLower As String = fullMsg.ToLower()
        ' The match is a substring match on the lower-cased text. "535 5.7.8 Authentication
        ' failed" matches both "auth" and "535", so it produces the login hint.
        If msgLower.Contains("authentication") OrElse msgLower.Contains("auth") OrElse msgLower.Contains("5.7") OrElse msgLower.Contains("535") Then
            friendly = "Anmeldung am Mailserver fehlgeschlagen. Bitte Benutzer/Passwort prüfen und sicherstellen, dass SMTP-Versand erlaubt ist."
            Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
        End If

        ' Recipient problems
        If msgLower.Contains("mailbox") OrElse msgLower.Contains("recipient") OrElse msgLower.Contains("5.1") OrElse msgLower.Contains("550") Then
            ' For example, "550 5.1.1 Mailbox unavailable" produces this hint, as long as none of
            ' the earlier categories matched.
            friendly = "Empfänger-Adresse wurde vom Mailserver abgelehnt. Bitte E-Mail-Adressen prüfen."
            Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
        End If

        ' Size problems
        If msgLower.Contains("size") OrElse msgLower.Contains("too large") OrElse msgLower.Contains("5.3.4") OrElse msgLower.Contains("552") Then
            ' For example, "552 5.3.4 Message size exceeds limit" produces this hint, unless an
            ' earlier category already matched the text.
            friendly = "E-Mail/Anhang ist zu groß. Bitte Anhänge verkleinern oder aufteilen."
            Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
        End If

        ' Generic by status code
        Select Case ex.StatusCode
            ' This runs only when no text pattern matched. Status codes not listed here keep the
            ' generic "E-Mail konnte nicht gesendet werden." text.
            Case SmtpStatusCode.GeneralFailure
                friendly = "Allgemeiner SMTP-Fehler. Bitte Server/Port/SSL und Netzwerk prüfen. Port 465 oder 587 testen."
            Case SmtpStatusCode.ClientNotPermitted
                friendly = "Versand nicht erlaubt. Bitte SMTP-Rechte/Relay-Einstellungen prüfen."
            Case SmtpStatusCode.MustIssueStartTlsFirst
                friendly = "Server verlangt TLS/STARTTLS. Bitte Port 587 mit TLS verwenden."
            Case SmtpStatusCode.MailboxBusy, SmtpStatusCode.InsufficientStorage
                friendly = "Mailserver ist ausgelastet. Bitte später erneut versuchen."
        End Select

        ' This is reached only from the Select Case, where the friendly text is either one of the
        ' four status hints or the generic default.
        Return "ERR_100: " & friendly & " (Technik: " & fullMsg & ")"
    End Function

    ''' <summary>
    ''' The input is trimmed and lower-cased. German and English yes/no words and 1/0 are accepted.
    ''' For example, " Ja " gives True, "n" gives False, and "maybe", "" or Nothing give defVal.
    ''' </summary>
    Private Function ParseBool(ByVal s As String, ByVal defVal As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return defVal
        Dim k = s.Trim().ToLowerInvariant()
        Select Case k
            Case "1", "true", "ja", "yes", "y" : Return True
            Case "0", "false", "no", "nein", "n" : Return False
            Case Else : Return defVal
        End Select
    End Function

    ''' <summary>
    ''' This shows a modal drop-down picker. It returns the text of the selected item when OK or
    ''' Enter is used, and "" after Cancel, Escape or any other close. Items are fixed entries, so
    ''' the user cannot type free text.
    ''' </summary>
    Public Function SHOW_DLGCOMBO(ByVal Titel As String, ByVal Beschreibung As String, ByVal items() As String, ByVal sorted As Boolean, ByVal formWidth As Integer, ByVal formHeight As Integer, ByVal themeIniPath As String, ByVal themeMode As String, ByVal btnOKText As String) As String
        Dim res As String = ""

        ' --- Arbeitsfläche des Monitors, in dem der Cursor steht ---
        Dim curPos As Point = Cursor.Position
        ' The working area (the screen without the taskbar) is taken from the monitor under the
        ' mouse cursor. It is only used to fill in sizes of 1 or less.
        Dim scr As Screen = Screen.FromPoint(curPos)
        Dim work As Rectangle = scr.WorkingArea

        ' --- Größe setzen: <=1 = Bildschirmgröße, >1 = Pixelangabe ---
        If formWidth <= 1 AndAlso formHeight <= 1 Then
            ' Each dimension of 1 or less is replaced by the working area on its own axis. For
            ' example, formWidth 0 with formHeight 300 gives the full working-area width and a
            ' height of 300.
            formWidth = work.Width
            formHeight = work.Height
        Else
            If formWidth <= 1 Then formWidth = work.Width
            If formHeight <= 1 Then formHeight = work.Height
        End If

        ' KeyPreview lets the form's KeyDown handler see Escape and Enter even while the combo box
        ' has focus. With no border, the drag handler and the key handlers are the ways to move
        ' and close the form.
        Dim MC2Color = Color.FromArgb(172, 185, 210)
        ' --- Form ---
        Dim dialog As New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .TopMost = True,
            .Width = formWidth,
            .Height = formHeight,
            .KeyPreview = True,
            .BackColor = MC2Color
        }

        ' Formular verschieben mithilfe der Titelzeile und des Hauptrahmens
        Dim dragHandler As MouseEventHandler = Sub(sender As Object, e As MouseEventArgs) Form_dialog_MouseDown(dialog, e)
        ' The same handler passes the dialog itself to Form_dialog_MouseDown. It is attached to
        ' the form, the title, the description and the panels, so a press on any of them reaches
        ' that method.
        AddHandler dialog.MouseDown, dragHandler


        ' ==== Abstand für alle Elemente ====
        Dim padMargin As Integer = 15

        ' --- TableLayoutPanel als Grundcontainer ---

        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(padMargin),
            .ColumnCount = 1,
            .RowCount = 4
        }
        ' Row 2 takes 100 percent of the height left over after the auto-sized rows. This pushes
        ' the button row to the bottom edge whatever the form height is.
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Row 0 & 1: Titel und Beschreibung (Auto-Größe)
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' Combobox füllt
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize)) ' Button-Reihe
        dialog.Controls.Add(tbl)


        ' --- Titel (optional) ---
        Dim titleLabel As Label = Nothing
        ' In VB a Nothing string equals "", so a Nothing title also leaves row 0 empty. In that
        ' case titleLabel stays Nothing, which the no-theme branch below checks.
        If Titel <> "" Then
            titleLabel = New Label() With {
                .Text = Titel,
                .AutoSize = True,
                .Dock = DockStyle.Top
            }
            ' The bold font is derived from the label's default font. Without a theme it is
            ' replaced again further down by a larger bold font.
            titleLabel.Font = New Font(titleLabel.Font, FontStyle.Bold)
            titleLabel.Tag = "titel"
            titleLabel.Margin = New Padding(0) ' kein eigener Offset

            tbl.Controls.Add(titleLabel, 0, 0)
            AddHandler titleLabel.MouseDown, dragHandler
        End If


        ' --- Beschreibung (optional) ---
        If Beschreibung <> "" Then
            ' MaximumSize of 0,0 means no size limit, so the auto-sized label grows with its text.
            Dim descLabel As New Label() With {
                .Text = Beschreibung,
                .AutoSize = True,
                .Dock = DockStyle.Top,
                .MaximumSize = New Size(0, 0),
                .Margin = New Padding(0, 0, 0, 6)
            }

            tbl.Controls.Add(descLabel, 0, 1)
            AddHandler descLabel.MouseDown, dragHandler

        End If


        ' --- Combobox ---
        Dim combo As New ComboBox() With {
            .Dock = DockStyle.Fill,
                    .DropDownStyle = ComboBoxStyle.DropDownList,
                    .FlatStyle = FlatStyle.Flat,
                    .Margin = New Padding(0, 0, 0, 6)
                }
        ' Sorted is set before the items are added, so they are inserted in sorted order. The
        ' SelectedIndex of 0 below then picks the alphabetically first item, not the caller's
        ' first item.
        combo.Sorted = sorted

        ' Items hinzufügen und sofort ersten Eintrag auswählen
        If items IsNot Nothing AndAlso items.Length > 0 Then
            combo.Items.AddRange(items)
            ' Preselecting an item means OK works right away. With Nothing or an empty array
            ' nothing is selected, and OK only shows the warning.
            combo.SelectedIndex = 0
        End If

        tbl.Controls.Add(combo, 0, 2) ' volle Breite


        ' --- Buttons (OK und Abbruch) ---
        Dim btnOK As New Button() With {
            .Text = btnOKText,
            .AutoSize = True
        }
        ' The Cancel caption is fixed. The OK caption is taken from btnOKText as passed, so an
        ' empty value gives an empty button.
        Dim btnCancel As New Button() With {
            .Text = "Abbruch",
            .AutoSize = True
        }

        ' Farben und Flat-Style
        btnOK.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0

        btnOK.BackColor = Color.White
        btnOK.ForeColor = Color.Black
        btnCancel.BackColor = Color.White
        btnCancel.ForeColor = Color.Black

        ' Links 6 rechts 0
        btnCancel.Margin = New Padding(6, 0, 0, 0)
        btnOK.Margin = New Padding(6, 0, 0, 0)

        ' --- Innerer Container für die Buttons: AutoSize, Dock Top ---
        Dim btnTable As New TableLayoutPanel() With {
            .AutoSize = True,
            .Dock = DockStyle.Top,
            .ColumnCount = 2
        }
        ' Column 0 is a stretching placeholder holding an empty label. It pushes the auto-sized
        ' button column to the right edge.
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) ' linker Platzhalter
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        btnTable.AutoSize = True
        btnTable.AutoSizeMode = AutoSizeMode.GrowAndShrink
        btnTable.Dock = DockStyle.Fill
        btnTable.Margin = New Padding(0)
        btnTable.Padding = New Padding(0)


        ' --- Panel für die Buttons (AutoSize, preferred height) ---
        Dim pnlButtons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .Dock = DockStyle.Top, ' oben im btnTable
            .WrapContents = False
        }
        pnlButtons.AutoSize = True
        pnlButtons.AutoSizeMode = AutoSizeMode.GrowAndShrink
        pnlButtons.Dock = DockStyle.Fill
        pnlButtons.Margin = New Padding(0)
        pnlButtons.Padding = New Padding(0)
        pnlButtons.Controls.Add(btnCancel)
        ' Controls flow left to right in the order they are added, so OK ends up at the far right.
        pnlButtons.Controls.Add(btnOK)

        ' Buttons in die Reihen einfügen
        btnTable.Controls.Add(New Label() With {.AutoSize = True, .Text = ""}, 0, 0)
        btnTable.Controls.Add(pnlButtons, 1, 0)

        ' Die btnTable ist der einzige Eintrag in Row 3
        tbl.Controls.Add(btnTable, 0, 3)


        ' --- Theme wird angewandt ---
        If Not String.IsNullOrWhiteSpace(themeIniPath) AndAlso Not String.IsNullOrWhiteSpace(themeMode) Then
            ' The {APPPATH} placeholder is replaced only when MCAppPath is set; otherwise the path
            ' is passed to ApplyTheme unchanged. Both the INI path and the mode must be non-blank
            ' for the theme to apply.
            Dim rp As String = themeIniPath
            If Not String.IsNullOrEmpty(MCAppPath) Then rp = rp.Replace("{APPPATH}", MCAppPath)
            THEME.ApplyTheme(dialog, rp, themeMode) ' Theme anwenden
        Else
            ' --- Ohne Theme: Titel fett und größer ---
            If titleLabel IsNot Nothing Then
                ' This only runs without a theme. The title is rebuilt 2 points larger than its
                ' current font and in bold.
                titleLabel.Font = New Font(titleLabel.Font.FontFamily, titleLabel.Font.Size + 2, FontStyle.Bold)
            End If
        End If

        ' --- Button Events ---
        AddHandler btnCancel.Click, Sub(sender, e)
                                        ' Zurücksetzen und schließen
                                        combo.SelectedIndex = -1
                                        ' Clearing the selection and the result means Cancel
                                        ' always returns "", even if an item was selected before.
                                        res = "" ' Ergebnis löschen
                                        dialog.Close()
                                    End Sub

        AddHandler btnOK.Click, Sub(sender, e)
                                    ' With DropDownList, SelectedIndex is -1 only when there are
                                    ' no items. In that case the dialog stays open and only Cancel
                                    ' or Escape can close it.
                                    If combo.SelectedIndex >= 0 Then
                                        ' gültiges Item gewählt --> Ergebnis speichern, schließen
                                        res = combo.Items(combo.SelectedIndex).ToString
                                        dialog.Close()
                                        Return
                                    Else
                                        ' ungültige Auswal --> Warnung anzeigen
                                        MessageBox.Show("Ungültige Auswahl")
                                    End If
                                End Sub

        ' Escape --> Abbrechen, Enter --> Auswahl übernehmen
        AddHandler dialog.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                       ' Enter goes through PerformClick, so it follows the same
                                       ' rules as clicking OK, including the warning when nothing
                                       ' is selected.
                                       If e.KeyCode = Keys.Escape Then
                                           btnCancel.PerformClick()
                                       ElseIf e.KeyCode = Keys.Enter Then
                                           btnOK.PerformClick()
                                       End If
                                   End Sub

        ' --- Events zum Verschieben für das Formular ---
        AddHandler tbl.MouseDown, dragHandler
        ' These extra registrations let a press on the empty padding or the button row move the
        ' dialog too.
        AddHandler btnTable.MouseDown, dragHandler

        ' --- Runde Ecken setzen ---
        RundeEcken(dialog, 10) ' runde Ecken 10

        ' --- Dialog anzeigen (modal) ---
        dialog.ShowDialog()
        ' ShowDialog blocks until a handler calls Close. The lambdas have written res by then, so
        ' it can be returned after the form is disposed.
        dialog.Dispose()

        ' --- Rückgabe ---
        Return res

    End Function

    ''' <summary>
    ''' This shows a modal checklist. On OK it returns the checked item texts joined with ";" in
    ''' list order, and "" on cancel. listMin and listMax limit how many items may be checked;
    ''' values of 0 or less switch a limit off. When both are 1 the dialog runs in single-selection
    ''' mode.
    ''' </summary>
    Public Function SHOW_DLGLIST(ByVal Titel As String, ByVal Beschreibung As String, ByVal items() As String, ByVal sorted As Boolean, ByVal formWidth As Integer, ByVal formHeight As Integer, ByVal listMin As Integer, ByVal listMax As Integer, ByVal themeIniPath As String, ByVal themeMode As String, ByVal btnOKText As String) As String
        ' --- Parameter merken ---
        Dim minCount As Integer = listMin
        ' The lambdas below capture these copies and res. Their values at click time decide how
        ' the dialog behaves.
        Dim maxCount As Integer = listMax
        Dim res As String = ""

        ' --- Arbeitsfläche des Monitors, in dem der Cursor steht ---
        Dim curPos As Point = Cursor.Position
        Dim scr As Screen = Screen.FromPoint(curPos)
        Dim work As Rectangle = scr.WorkingArea

        ' --- Größe setzen: <=1 = Bildschirmgröße, >1 = Pixelangabe ---
        If formWidth <= 1 AndAlso formHeight <= 1 Then
            formWidth = work.Width
            formHeight = work.Height
        Else
            If formWidth <= 1 Then formWidth = work.Width
            If formHeight <= 1 Then formHeight = work.Height
        End If

        Dim MC2Color = Color.FromArgb(172, 185, 210)
        ' --- Form ---
        Dim dialog As New Form() With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.CenterScreen,
            .TopMost = True,
            .Width = formWidth,
            .Height = formHeight,
            .KeyPreview = True,
            .BackColor = MC2Color
        }

        ' Formular verschieben mithilfe der Titelzeile und des Hauptrahmens
        Dim dragHandler As MouseEventHandler = Sub(sender As Object, e As MouseEventArgs) Form_dialog_MouseDown(dialog, e)
        AddHandler dialog.MouseDown, dragHandler


        ' ==== Abstand für alle Elemente ====
        Dim padMargin As Integer = 15


        ' --- TableLayoutPanel als Grundcontainer ---
        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(padMargin),
            .ColumnCount = 1,
            .RowCount = 5
        }
        ' There are five rows: title, description, list with 100 percent height, select-all box,
        ' and buttons. The list row takes all the free height.
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Row 0 & 1: Titel + Beschreibung (Auto-Größe)
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' Liste füllt
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize)) ' Note-Label
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize)) ' Button-Reihe
        dialog.Controls.Add(tbl)


        ' --- Titel (optional) ---
        Dim titleLabel As Label = Nothing
        ' A Nothing title counts as "" in the VB comparison, so no label is created for it.
        If Titel <> "" Then
            titleLabel = New Label() With {
                .Text = Titel,
                .AutoSize = True,
                .Dock = DockStyle.Top,
                .Margin = New Padding(0) ' kein eigener Offset
            }
            ' The title stays bold at its default size. Unlike the combo dialog, there is no
            ' enlarged title when no theme is given.
            titleLabel.Font = New Font(titleLabel.Font, FontStyle.Bold)
            titleLabel.Tag = "titel"

            tbl.Controls.Add(titleLabel, 0, 0)
            AddHandler titleLabel.MouseDown, dragHandler
        End If


        ' --- Beschreibung (optional) ---
        Dim descLabel As Label = Nothing
        If Beschreibung <> "" Then
            descLabel = New Label() With {
                .Text = Beschreibung,
                .AutoSize = True,
                .Dock = DockStyle.Top,
                .Margin = New Padding(0, 0, 0, 6)
            }
            tbl.Controls.Add(descLabel, 0, 1)

            AddHandler descLabel.MouseDown, dragHandler
        End If


        ' --- Checkliste ---
        Dim checkList As New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .BorderStyle = BorderStyle.None,
            .Margin = New Padding(0, 0, 0, 6)
        }

        ' --- Items hinzufügen, optional sortieren ---
        If items IsNot Nothing Then
            ' The clone keeps the caller's array order unchanged when the items are sorted.
            Dim arr = DirectCast(items.Clone(), String())
            If sorted AndAlso arr.Length > 1 Then
                ' Sorting ignores case and uses invariant culture. For example, {"b", "A"} is
                ' shown as "A", "b".
                Array.Sort(arr, StringComparer.InvariantCultureIgnoreCase)
            End If
            For i As Integer = 0 To arr.Length - 1
                Dim s = arr(i)
                If s Is Nothing Then Continue For
                Dim t = s.Trim()
                ' Nothing entries and entries that are empty after trimming are dropped. Items are
                ' stored trimmed, so " x " is shown and returned as "x".
                If t <> "" Then checkList.Items.Add(t)
            Next
        End If


        ' --- Waagerechte Scrollbar: breitester Eintrag sichtbar machen ---
        checkList.HorizontalScrollbar = True
        Dim maxWidth As Integer = 0
        Using g As Graphics = checkList.CreateGraphics()
            For Each itm In checkList.Items
                ' The width of each item is measured with the list's font plus 30 pixels. The
                ' largest value becomes the scroll extent, and an empty list gives 0.
                Dim w As Integer = TextRenderer.MeasureText(g, itm.ToString(), checkList.Font).Width + 30
                If w > maxWidth Then maxWidth = w
            Next
        End Using
        ' HorizontalExtent only takes effect because HorizontalScrollbar was switched on above.
        checkList.HorizontalExtent = maxWidth

        tbl.Controls.Add(checkList, 0, 2) ' volle Breite, füllt den Platz


        ' --- Alle markieren, Info und Buttons ---
        Dim isSingleSelection As Boolean = (minCount = 1 AndAlso maxCount = 1)
        ' isUpdating is set only while the select-all loop runs. The select-all handler returns at
        ' once while it is set.
        Dim isUpdating As Boolean = False

        ' ItemCheck-Event für die Begrenzung der Auswahl (immer registriert)
        AddHandler checkList.ItemCheck, Sub(sender As Object, e As ItemCheckEventArgs)
                                            ' ItemCheck fires before the state changes, so
                                            ' CheckedItems.Count does not yet include the item
                                            ' being checked. With maxCount 2 and two items
                                            ' checked, a third check is turned back to Unchecked.
                                            ' Unchecking is always allowed, so in single-selection
                                            ' mode the current item must be unchecked before
                                            ' another one can be picked.
                                            If e.NewValue = CheckState.Checked Then
                                                ' maxCount of 0 or less means there is no upper
                                                ' limit.
                                                If maxCount > 0 AndAlso checkList.CheckedItems.Count >= maxCount Then
                                                    e.NewValue = CheckState.Unchecked ' neues Häkchen verhindern
                                                End If
                                            End If
                                        End Sub

        Dim allCheck As CheckBox = Nothing
        ' The select-all box exists only when the dialog is not limited to exactly one item. Its
        ' caption shows the number of items that remain after filtering.
        If Not isSingleSelection Then
            ' --- "Alle auswählen"-Checkbox ---
            allCheck = New CheckBox() With {
                .Text = "Alle markieren / demarkieren (Gesamt: " & checkList.Items.Count & ")",
                .AutoSize = True,
                .Dock = DockStyle.Top,
                .Margin = New Padding(0, 0, 0, 6)
            }

            AddHandler allCheck.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                    ' The early return also covers an empty list, where
                                                    ' there is nothing to toggle.
                                                    If isUpdating Then Return
                                                    If checkList.Items.Count = 0 Then Return

                                                    isUpdating = True
                                                    For i As Integer = 0 To checkList.Items.Count - 1
                                                        ' Each SetItemChecked call goes through the
                                                        ' ItemCheck limit. With maxCount 3 and 5 items,
                                                        ' "select all" checks only the first three.
                                                        checkList.SetItemChecked(i, allCheck.Checked)
                                                    Next
                                                    isUpdating = False

                                                    Dim allSelected As Boolean = (checkList.CheckedItems.Count = checkList.Items.Count) ' true, wenn alle markiert
                                                    ' The caption reflects the actual result. In the
                                                    ' example with 3 of 5 items checked, the box is
                                                    ' ticked but the caption still reads "Alle
                                                    ' markieren".
                                                    allCheck.Text = If(allSelected, "Alle demarkieren (Gesamt: ", "Alle markieren (Gesamt: ") & checkList.Items.Count & ")"
                                                End Sub
            ' Without the select-all box, row 3 gets an absolute height of 0 in the else branch.
            ' Otherwise the empty auto-size row would still take space above the buttons.
            tbl.Controls.Add(allCheck, 0, 3)
        Else
            ' Reihe 3 (nicht benötigt) auf die kleinste Größe zusammenziehen, nur so fängt der Buttonteil mit Reihe 4 ganz unten an
            tbl.RowStyles(3) = New RowStyle(SizeType.Absolute, 0)
        End If

        ' --- Buttons OK / Abbruch ---
        Dim btnOK As New Button() With {
            .Text = If(btnOKText <> "", btnOKText, "OK"),
            .AutoSize = True
        }
        ' If the OK caption is blank or Nothing it falls back to "OK", because Nothing compares
        ' equal to "" in VB. The Cancel caption is fixed.
        Dim btnCancel As New Button() With {
            .Text = "Abbruch",
            .AutoSize = True
        }

        ' Farben und Flat-Style
        btnOK.FlatStyle = FlatStyle.Flat
        btnOK.FlatAppearance.BorderSize = 0
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.FlatAppearance.BorderSize = 0

        btnOK.BackColor = Color.White
        btnOK.ForeColor = Color.Black
        btnCancel.BackColor = Color.White
        btnCancel.ForeColor = Color.Black

        ' --- Innerer Container für die Buttons ---
        Dim btnTable As New TableLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) ' linker Platzhalter
        btnTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        ' --- Panel für die Buttons (AutoSize, preferred height) ---
        Dim pnlButtons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0)
        }
        pnlButtons.Controls.Add(btnCancel)
        ' Cancel is added first and OK second, so OK sits at the right edge, next to the
        ' stretching placeholder column.
        pnlButtons.Controls.Add(btnOK)

        ' Buttons in die Reihen einfügen
        btnTable.Controls.Add(New Label() With {.AutoSize = True, .Text = ""}, 0, 0)
        btnTable.Controls.Add(pnlButtons, 1, 0)

        ' letzte Reihe (4)
        tbl.Controls.Add(btnTable, 0, 4)


        ' --- Theme wird angewendet ---
        If Not String.IsNullOrWhiteSpace(themeIniPath) AndAlso Not String.IsNullOrWhiteSpace(themeMode) Then
            ' As in the combo dialog, {APPPATH} is replaced only when MCAppPath is set. Unlike
            ' that dialog, there is no fallback styling here when no theme is given.
            Dim rp As String = themeIniPath
            If Not String.IsNullOrEmpty(MCAppPath) Then rp = rp.Replace("{APPPATH}", MCAppPath)
            THEME.ApplyTheme(dialog, rp, themeMode) ' Theme anwenden
        End If


        ' --- Event für Abbrechen ---
        AddHandler btnCancel.Click, Sub(s, e)
                                        ' Zurücksetzen und schließen
                                        checkList.Items.Clear()
                                        ' The items are cleared before closing, and the returned
                                        ' result is "".
                                        res = "" ' Ergebnis löschen
                                        dialog.Close()
                                    End Sub

        ' --- Event für OK ---
        AddHandler btnOK.Click, Sub(s, e)
                                    ' Liste der ausgewählten Strings sammeln
                                    Dim selected As New List(Of String)
                                    ' CheckedItems lists items in display order, so the result
                                    ' follows the sorted or original list order, not the order in
                                    ' which they were clicked.
                                    For Each index In checkList.CheckedItems
                                        Dim txt = checkList.GetItemText(index).Trim()
                                        If txt <> "" Then selected.Add(txt)
                                    Next

                                    ' Mindestanzahl prüfen
                                    If minCount > 0 AndAlso selected.Count < minCount Then
                                        ' If too few items are checked, the dialog stays open.
                                        ' With listMin 2 and one item checked, the message appears
                                        ' and nothing is returned yet.
                                        MessageBox.Show("Bitte mindestens " & minCount & " Eintrag/Einträge auswählen.")
                                        Return
                                    End If

                                    ' --- Ergebnis zusammensetzen ---
                                    ' mehrere Einträge durch Semikolon getrennt
                                    res = String.Join(";", selected)
                                    ' For example, if "A" and "C" are checked the result is "A;C".
                                    ' With listMin at 0 or less and nothing checked, OK also
                                    ' returns "", the same value as Cancel.
                                    dialog.Close()
                                End Sub

        ' Escape --> Abbrechen, Enter --> Dialog abschliessen
        AddHandler dialog.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                       ' KeyPreview routes these keys to the form first. Enter
                                       ' therefore applies the listMin check just like a click on
                                       ' OK.
                                       If e.KeyCode = Keys.Escape Then
                                           btnCancel.PerformClick()
                                       ElseIf e.KeyCode = Keys.Enter Then
                                           btnOK.PerformClick()
                                       End If
                                   End Sub

        ' --- Fokus auf die ListBox je nach Situation ---
        AddHandler dialog.Shown, Sub(sender As Object, e As EventArgs)
                                     ' Outside single-selection mode, allCheck always exists, so
                                     ' the select-all box gets focus. Focus is set in Shown
                                     ' because controls cannot take focus before the form is
                                     ' visible.
                                     If isSingleSelection Then
                                         checkList.Focus() ' Fokus für Einfachauswahl
                                     ElseIf allCheck IsNot Nothing Then
                                         allCheck.Focus() ' Fokus für Mehrfachauswahl
                                     End If
                                 End Sub

        ' --- Runde Ecken setzen ---
        RundeEcken(dialog, 10) ' runde Ecken 10

        ' --- Dialog anzeigen (modal) ---
        dialog.ShowDialog()
        ' Disposal happens after ShowDialog returns. res was already filled by the button lambdas.
        dialog.Dispose()

        ' The return value is "" after Cancel, Escape or any other close; otherwise it is the
        ' ";"-joined selection.
        Return res
    End Function

End Class
