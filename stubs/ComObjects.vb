' Stand-in for COM activation (CreateObject / GetObject), which Mono does not have.
' Linked into each project that calls them, so the calls stay as written: the class whose ProgId
' attribute or full name fits is looked up in the loaded assemblies and in the assemblies beside
' the program, and created. GetObject without a path attaches only to an object that CreateObject
' made earlier in this process, and fails like Windows when there is none.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Friend Module ComObjects

    Private ReadOnly RunningObjects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Function CreateObject(ByVal ProgId As String, Optional ByVal ServerName As String = "") As Object
        Dim comType As Type = FindComType(ProgId)
        If comType Is Nothing Then
            Throw New Exception("Cannot create ActiveX component.")
        End If
        Dim instance As Object = Activator.CreateInstance(comType)
        RunningObjects(ProgId) = instance
        Return instance
    End Function

    Friend Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If String.IsNullOrEmpty(PathName) AndAlso Not String.IsNullOrEmpty([Class]) AndAlso RunningObjects.ContainsKey([Class]) Then
            Return RunningObjects([Class])
        End If
        Throw New Exception("ActiveX component can't create object.")
    End Function

    Private Function FindComType(ByVal progId As String) As Type
        Dim assemblies As New List(Of Assembly)(AppDomain.CurrentDomain.GetAssemblies())
        For Each folder As String In New String() {AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(GetType(ComObjects).Assembly.Location)}
            For Each file As String In Directory.GetFiles(folder, "*.dll")
                Try
                    assemblies.Add(Assembly.LoadFrom(file))
                Catch
                End Try
            Next
        Next
        For Each candidate As Assembly In assemblies
            Dim types As Type()
            Try
                types = candidate.GetExportedTypes()
            Catch
                Continue For
            End Try
            For Each t As Type In types
                Dim attribute As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
                If String.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase) OrElse
                   (attribute IsNot Nothing AndAlso String.Equals(attribute.Value, progId, StringComparison.OrdinalIgnoreCase)) Then
                    Return t
                End If
            Next
        Next
        Return Nothing
    End Function

End Module
