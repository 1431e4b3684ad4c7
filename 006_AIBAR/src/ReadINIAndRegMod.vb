Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.VisualBasic.Devices

Module ReadINIAndRegMod


    Public Function ReadIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, Optional ByVal StdValue As String = "") As String
        ' Values longer than the 6000-character buffer come back truncated.
        Try
            '6000 Zeichen langen Puffer er- 
            '	stellen: 
            Dim sLine As New StringBuilder(6000)
            Dim sValue As String = ""
            ' An empty default is passed to the API, so a missing key leaves the buffer empty and
            ' StdValue applies below.
            Dim defaultValue As String = ""
            '	Substitutingstring für 
            '	fehlende Werte im Init-File: 
            '	GetPrivateProfileString(...) 
            '	ruft die in den Kernels 
            '	vorhandene Funktion auf, 
            '	welche direkt die Werte aus 
            '	den INI-Files holt:
            GetPrivateProfileString(section, key, defaultValue, sLine, sLine.Capacity, iniFilePath)
            'Gibts den Wert nicht, nimmt 
            '	er den DefaultValue:
            If sLine.Length = 0 Then
                ' A key that is missing and a key present with an empty value both give length
                ' zero, so both return StdValue.
                sValue = StdValue
            Else
                sValue = sLine.ToString
            End If

            ' If an exception occurs, the empty Catch leaves the return value at Nothing rather
            ' than StdValue.
            ReadIni = sValue
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Insert or change a value in an INI file
    ''' Returns true if everything is ok, false otherwise
    ''' </summary>
    ''' <param name="iniFilePath">INI file path</param>
    ''' <param name="section">Name of the group</param>
    ''' <param name="key">Name of the value</param>
    ''' <param name="value">Value</param>
    ''' <returns>True or False</returns>
    Public Function SaveIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        ' The API returns zero on failure; any nonzero result maps to True.
        If WritePrivateProfileString(section, key, value, iniFilePath) = 0 Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Values that are absent from the registry read as 0.
    ''' </summary>
    Public Sub LoadWinsizeReg(ByRef Myform As Form, ProduktName As String)
        Try

            Dim [sTop] As Integer
            Dim sLeft As Integer
            Dim sWidth As Integer
            Dim sHeight As Integer
            Dim sWinstate As Integer
            'WELDENOR SOFTWARE for the 2.0.3.4 installation
            [sTop] = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "TOP", 0)
            sLeft = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "LEFT", 0)
            sWidth = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WIDTH", 0)
            sHeight = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "HEIGHT", 0)
            sWinstate = Val(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", 0))

            ' Width 0 and top 0 together mean nothing was saved. The form then keeps its size and
            ' is centred on the primary working area: for a 1920x1040 area and an 800x600 form,
            ' left is 560 and top is 220.
            If sWidth = 0 And [sTop] = 0 Then
                Dim sResolutionX As Integer = Screen.PrimaryScreen.WorkingArea.Width
                Dim sResolutionY As Integer = Screen.PrimaryScreen.WorkingArea.Height

                sWidth = Myform.Width
                sHeight = Myform.Height

                sLeft = (sResolutionX - sWidth) \ 2
                [sTop] = (sResolutionY - sHeight) \ 2

            End If

            ' WINSTATE holds "2" for Maximized and "0" for Normal, as SaveWinsizeReg writes them.
            ' With Option Strict Off the number converts straight to the enum.
            Myform.WindowState = sWinstate
            Myform.Top = [sTop]
            Myform.Left = sLeft
            Myform.Width = sWidth
            Myform.Height = sHeight


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lädt die Fensterposition aus der Registry.
    ''' Wenn keine Daten vorhanden sind, wird das Fenster unten rechts positioniert.
    ''' </summary>
    ''' <param name="Myform">Das zu positionierende Fenster.</param>
    ''' <param name="ProduktName">Sub-Key unter "...\WELDENOR SOFTWARE\AI\".</param>
    ''' <remarks>
    ''' <para><b>Postkondition:</b> Fenster ist positioniert, sichtbar auf mindestens einem Monitor.</para>
    ''' <para><b>Zustandsänderungen:</b> Myform.StartPosition, Myform.Location</para>
    ''' <para><b>Fehlerbehandlung:</b> Bei Exception → Default-Position (unten rechts), kein Rethrow.</para>
    ''' </remarks>
    Public Sub LoadWinsizePos(ByRef Myform As Form, ProduktName As String)
        Try
            Dim [sTop] As Integer
            Dim sLeft As Integer


            'WELDENOR Software for the 2.0.3.5 installation
            [sTop] = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "TOP", 0)
            sLeft = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "LEFT", 0)
            ' Both values at zero count as no saved position, so a window that was actually saved
            ' at 0,0 also goes to the bottom right.
            If ([sTop] = 0) AndAlso (sLeft = 0) Then
                ' Keine gültigen Werte gefunden → Bottom Right Position einstellen
                PositionFormBottomRight(Myform)
                Return
            End If
            ' Fensterposition aus Registry anwenden

            Myform.StartPosition = FormStartPosition.Manual

            Myform.Location = New Point(sLeft, [sTop])

            ' Prüfen, ob das Fenster auf irgendeinem Screen sichtbar wäre
            Dim windowRect As New Rectangle(Myform.Location, Myform.Size)

            ' Any overlap with any monitor's working area counts as visible, even a sliver. A
            ' position on a monitor that is no longer attached falls back to the default.
            Dim isVisible = Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(windowRect))

            If Not isVisible Then
                PositionFormBottomRight(Myform)
            End If
        Catch
            ' Any failure, such as a registry read or a value conversion, also falls back to the
            ' default position.
            PositionFormBottomRight(Myform)
        End Try

    End Sub

    ''' <summary>
    ''' Setzt das Fenster an eine gültige Default-Position: unten-rechts auf dem Primärmonitor.
    ''' </summary>
    ''' <param name="frm">Das zu repositionierende Fenster.</param>
    Private Sub PositionFormBottomRight(frm As Form)
        Dim workingArea = Screen.PrimaryScreen.WorkingArea
        ' This leaves a 10 px margin from the working area's right and bottom edges. For a
        ' 1920x1040 area and a 300x80 form, the form goes to 1610,950.
        Dim x = workingArea.Right - frm.Width - 10
        Dim y = workingArea.Bottom - frm.Height - 10

        ' Keinen WindowState setzen – Form bleibt normal
        frm.StartPosition = FormStartPosition.Manual
        frm.Location = New Point(x, y)

    End Sub


    Public Sub SaveWinsizeReg(ByRef Myform As Form, ProduktName As String)
        'speichern der Fenstergröße und Position
        Try

            ' Maximized and minimized bounds are not saved, so the last normal bounds remain for the next load.
            If Myform.WindowState = FormWindowState.Normal Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "TOP", Myform.Top)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "LEFT", Myform.Left)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WIDTH", Myform.Width)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "HEIGHT", Myform.Height)
            End If

            If Myform.WindowState <> FormWindowState.Minimized Then
                ' WINSTATE is stored as a string, and the loader passes it through Val.
                If Myform.WindowState = FormWindowState.Maximized Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "2")
                If Myform.WindowState = FormWindowState.Normal Then My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "0")
            Else
                ' Minimized is stored as 0, so the next start opens in the normal state.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "0")
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Only the position is stored, under the AI subkey that LoadWinsizePos reads. The size is not
    ''' stored.
    ''' </summary>
    Public Sub SaveWinsizeRegPos(ByRef Myform As Form, ProduktName As String)
        'speichern der Fensterposition
        Try

            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "TOP", Myform.Top)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "LEFT", Myform.Left)

        Catch ex As Exception

        End Try
    End Sub

End Module
