' Script outcome: abort and success flags plus text, which starts empty.
Namespace BeltaNor
Public NotInheritable Class IxdelixScriptResult
    Public Property ShouldAbort As Boolean
    Public Property Success As Boolean
    Public Property Text As String = String.Empty
End Class
End Namespace
