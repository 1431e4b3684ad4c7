' Persists user settings in two stores: ini values through the profile-string API, and form
' geometry per product name under HKEY_CURRENT_USER. Each Save routine has a Load counterpart that
' reads the same key, so both sides of a pair must get the same product name. SaveWinsizeReg and
' LoadWinsizeReg keep bounds and window state under the product key. SaveWinsizeRegPos and
' LoadWinsizePos keep only the position under an extra AI subkey. When nothing is stored, the Load
' routines place the form themselves, and the registry routines discard any exception.
Imports System.Text

Module ReadINIAndRegMod
    ''' <summary>
    '''     Reads a value out of an ini file
    ''' </summary>
    ''' <returns>Value or StdValue if section or key is not existing</returns>
    Public Function ReadIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, Optional ByVal StdValue As String = "") As String
        Try
            ' The capacity of 6000 characters is passed as the buffer size, so a longer stored
            ' value comes back truncated.
            Dim txt As New StringBuilder(6000)
            Dim returnValue As String = ""
            Dim Lstr_Leer As String = StdValue

            ' The caller's default is passed, so a missing section or key yields StdValue.
            GetPrivateProfileString(section, key, Lstr_Leer, txt, txt.Capacity, iniFilePath)
            If txt Is Nothing Then
                returnValue = StdValue
            Else
                returnValue = txt.ToString()
            End If

            Return returnValue
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    '''     Writes a value into an ini file
    ''' </summary>
    ''' <returns>true if writing correct, false if not</returns>
    Public Function SaveIni(ByVal iniFilePath As String, ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Return WritePrivateProfileString(section, key, value, iniFilePath)
    End Function


    ''' <summary>
    ''' Restores what SaveWinsizeReg wrote. GetValue yields the default 0 for a missing value and
    ''' Nothing for a missing key, and both convert to 0 here.
    ''' </summary>
    Public Sub LoadWinsizeReg(ByRef Myform As Form, ByVal ProduktName As String)
        Try
            Dim Lint_Top As Integer
            Dim Lint_Left As Integer
            Dim Lint_Width As Integer
            Dim Lint_Height As Integer
            Dim Lint_Winstate As Integer

            Lint_Top = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "TOP", 0)
            Lint_Left = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "LEFT", 0)
            Lint_Width = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WIDTH", 0)
            Lint_Height = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "HEIGHT", 0)
            ' WINSTATE is stored as text, so Val turns it into a number; "2" maps to
            ' FormWindowState.Maximized and "0" to Normal.
            Lint_Winstate = Val(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", 0))

            ' A width and top of zero are taken to mean nothing was saved, and the form keeps its
            ' current size centred on the primary working area. For example, a 1920x1040 area and
            ' an 800x600 form give left 560 and top 220.
            If Lint_Width = 0 And Lint_Top = 0 Then
                ' Hauptformular-Position festlegen
                Dim screenWidth As Integer = Screen.PrimaryScreen.WorkingArea.Width
                Dim screenHeight As Integer = Screen.PrimaryScreen.WorkingArea.Height
                Lint_Width = Myform.Width
                Lint_Height = Myform.Height
                Lint_Left = (screenWidth - Lint_Width) \ 2
                Lint_Top = (screenHeight - Lint_Height) \ 2
            End If

            ' The window state is applied first, then the stored or computed bounds.
            Myform.WindowState = Lint_Winstate
            Myform.Top = Lint_Top
            Myform.Left = Lint_Left
            Myform.Width = Lint_Width
            Myform.Height = Lint_Height

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restores only the position, from the AI subkey written by SaveWinsizeRegPos, and leaves the
    ''' size alone.
    ''' </summary>
    Public Sub LoadWinsizePos(ByRef Myform As Form, ByVal ProduktName As String)
        Try
            Dim Lint_Top As Integer
            Dim Lint_Left As Integer


            Lint_Top = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "TOP", 0)
            Lint_Left = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "LEFT", 0)

            ' With no saved position, the form goes 10 pixels in from the right and bottom of the
            ' screen it is on. For example, a working area ending at 1920/1040 and a 400x300 form
            ' give (1510, 730).
            If Lint_Top = 0 And Lint_Left = 0 Then
                ' Hauptformular-Position festlegen
                Dim workingArea As Rectangle = Screen.FromControl(Myform).WorkingArea

                ' Berechne die X- und Y-Koordinaten, um das Hauptformular rechts unten zu platzieren
                Dim posX As Integer = workingArea.Right - Myform.Width - 10
                Dim posY As Integer = workingArea.Bottom - Myform.Height - 10
                Myform.Location = New Point(posX, posY)


            End If

            ' Only positive coordinates are applied; zero or negative values leave that axis where
            ' it is.
            If Lint_Top > 0 Then Myform.Top = Lint_Top
            If Lint_Left > 0 Then Myform.Left = Lint_Left


        Catch ex As Exception
        End Try
    End Sub


    Public Sub SaveWinsizeReg(ByRef Myform As Form, ByVal ProduktName As String)
        Try
            ' Bounds are skipped while maximized or minimized, so the stored normal size keeps its value.
            If Myform.WindowState = FormWindowState.Normal Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "TOP", Myform.Top)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "LEFT", Myform.Left)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WIDTH", Myform.Width)
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "HEIGHT", Myform.Height)
            End If

            ' A maximized form stores "2". A normal or minimized form stores "0", so the next load
            ' never restores a minimized window.
            If Myform.WindowState <> FormWindowState.Minimized Then

                If Myform.WindowState = FormWindowState.Maximized Then
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "2")

                End If

                If Myform.WindowState = FormWindowState.Normal Then
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "0")

                End If
            Else
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\" & ProduktName & "\POS", "WINSTATE", "0")

            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes Top and Left whatever the window state, so a minimized form stores the negative
    ''' coordinates Windows gives it, which LoadWinsizePos then skips.
    ''' </summary>
    Public Sub SaveWinsizeRegPos(ByRef Myform As Form, ByVal ProduktName As String)
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "TOP", Myform.Top)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WELDENOR SOFTWARE\AI\" & ProduktName & "\POS", "LEFT", Myform.Left)

        Catch Ex As Exception
        End Try
    End Sub

End Module
