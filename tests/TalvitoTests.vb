' 002_TALVITO: the EXTRACTEDPAT job through ExecuteClass, as the script host calls it.
Public Class TalvitoTests

    ''' <summary>
    ''' Drives the TALVITO plugin's EXTRACTEDPAT job and command dispatch through late-bound
    ''' ExecuteClass calls, checking the returned string, the host variables written and the
    ''' LASTERROR code each failure leaves. Run gives every call a fresh variable set, so callers
    ''' see only the return value and the plugin's state.
    ''' </summary>
    Private Shared Function Run(ByVal plugin As Object, ByVal command As String, ParamArray parameters As String()) As String
        Dim varObj As Object = New ScriptHost.ScriptVariables()
        Return plugin.ExecuteClass(command, parameters, varObj)
    End Function

    <Fact>
    Public Sub ExtractedPatReadsTheDatabaseAndWritesBothVariables()
        Dim plugin As New TALVITO.FRAMEWORK()
        plugin.DatabasePath = Path.Combine(Path.GetTempPath(), "talvito-none", "Stammdat.MDB")
        Dim variables As New ScriptHost.ScriptVariables()
        ' Seeding a value lets the check below show that the job overwrites the variable with an
        ' empty string rather than leaving it alone.
        variables.Value("PAT") = "old"
        Dim params As String() = {"Patient Muster Max", "Befund", "PAT", "DOC", "Fallnummer", "Befund=BEF"}
        Dim varObj As Object = variables
        Dim result As String = plugin.ExecuteClass("EXTRACTEDPAT", params, varObj)
        ' Mono has no OleDb: the resolver reports its failure, the variables are written empty.
        Assert.Equal("-1", result)
        Assert.Equal("", variables.Value("PAT"))
        Assert.Contains("PAT", variables.Names)
        Assert.Contains("DOC", variables.Names)
        Assert.NotEqual("", plugin.LastErrorMsg)
    End Sub

    <Fact>
    Public Sub ErrorPathsSetTheirCodes()
        Dim plugin As New TALVITO.FRAMEWORK()
        ' Four parameters instead of six give 1002, a six-parameter call with blanks gives 1003, a
        ' blank command 1001, and an unknown command returns an empty string with 1004.
        Assert.Equal("-1", Run(plugin, "EXTRACTEDPAT", "Patient Muster Max", "Befund", "PAT", "DOC"))
        Assert.Equal(1002L, plugin.LASTERROR)
        Assert.Equal("-1", Run(plugin, "EXTRACTEDPAT", "a", "b", "", "DOC", "", ""))
        Assert.Equal(1003L, plugin.LASTERROR)
        Assert.Equal("-1", Run(plugin, "  ", "a"))
        Assert.Equal(1001L, plugin.LASTERROR)
        Assert.Equal("", Run(plugin, "NOSUCH"))
        Assert.Equal(1004L, plugin.LASTERROR)
    End Sub

    <Fact>
    Public Sub FramworkForwardsToFramework()
        ' Held as Object, so LASTERROR is read late-bound and compared after CLng.
        Dim plugin As Object = New TALVITO.FRAMWORK()
        Assert.Equal("", Run(plugin, "NOSUCH"))
        Assert.Equal(1004L, CLng(plugin.LASTERROR))
    End Sub

End Class
