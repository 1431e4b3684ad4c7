' Plain stand-in for mpr.dll's WNetGetConnection, which Mono does not have. Linked into the part
' that calls it; the part's own Declare line is removed. No drive letter is mapped to a network
' share here, so it answers as Windows does for a local drive: ERROR_NOT_CONNECTED (2250).
Imports System.Text

Friend Module Mpr

    Friend Function WNetGetConnection(ByVal localName As String, ByVal remoteName As StringBuilder, ByRef length As Integer) As Integer
        Return 2250
    End Function

End Module
