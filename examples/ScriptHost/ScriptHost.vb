' Example script host: does the part of the program that loads the suite's plug-ins, and no more.
' ScriptHost.exe [/INIT=path] [/SET:NAME=value ...] PROGID COMMAND [param ...] [-- COMMAND [param ...] ...]
' Creates the plug-in by its ProgId, hands in the variable object, sets the init path, calls
' ExecuteClass for each command (one run keeps its variables) and prints the result, LASTERROR
' where the plug-in has it, and every variable that was set. A command written ".Name" calls the
' plug-in's public method Name with the parameters instead, as a script calls a COM method.
Module ScriptHost

    Function Main(ByVal args As String()) As Integer
        Dim variables As New ScriptVariables()
        Dim initPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim position As Integer = 0
        Do While position < args.Length AndAlso args(position).StartsWith("/")
            If args(position).StartsWith("/INIT=", StringComparison.OrdinalIgnoreCase) Then
                initPath = args(position).Substring(6)
            ElseIf args(position).StartsWith("/SET:", StringComparison.OrdinalIgnoreCase) AndAlso args(position).Contains("=") Then
                Dim assignment As String = args(position).Substring(5)
                variables.Value(assignment.Substring(0, assignment.IndexOf("="c))) = assignment.Substring(assignment.IndexOf("="c) + 1)
            End If
            position += 1
        Loop
        If args.Length - position < 2 Then
            Console.Error.WriteLine("usage: ScriptHost [/INIT=path] [/SET:NAME=value] PROGID COMMAND [param ...] [-- COMMAND ...]")
            Return 2
        End If

        Dim plugin As Object = CreateObject(args(position))
        Try
            plugin.InitPath(initPath)
        Catch ex As MissingMemberException
        End Try

        position += 1
        Do While position < args.Length
            Dim command As String = args(position)
            Dim parameters As New List(Of String)()
            position += 1
            Do While position < args.Length AndAlso args(position) <> "--"
                parameters.Add(args(position))
                position += 1
            Loop
            position += 1

            Dim paramList As String() = parameters.ToArray()
            Dim varObj As Object = variables
            Dim result As Object
            If command.StartsWith(".") Then
                result = CallByName(plugin, command.Substring(1), CallType.Method, parameters.Cast(Of Object)().ToArray())
            Else
                result = plugin.ExecuteClass(command, paramList, varObj)
            End If
            Console.WriteLine(command & " RESULT=" & CStr(result))
            Try
                Console.WriteLine(command & " LASTERROR=" & CStr(plugin.LASTERROR))
            Catch ex As MissingMemberException
            End Try
        Loop

        For Each name As String In variables.Names
            Console.WriteLine(name & "=" & variables.Value(name))
        Next
        Return 0
    End Function

End Module

''' <summary>The host's variables, as the plug-ins reach them: Value(name), "" for an unset name.</summary>
Public Class ScriptVariables
    Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Names As New List(Of String)()

    Public Property Value(ByVal name As String) As String
        Get
            Dim found As String = Nothing
            Return If(_values.TryGetValue(name, found), found, "")
        End Get
        Set(ByVal newValue As String)
            If Not _values.ContainsKey(name) Then Names.Add(name)
            _values(name) = newValue
        End Set
    End Property
End Class
