' Reads and writes the transcript correction rule document as XML through XmlSerializer. Load
' treats a missing file as an empty document and ensures Rules is never null, so its result can be
' edited and passed to Save. Save writes a temporary file first and only then swaps it over the
' target.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace BeltaNor
Public NotInheritable Class TranscriptRuleStore
    Private Sub New()
    End Sub

    Public Shared Function Load(path As String) As TranscriptRuleDocument
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Kein Pfad für die Transkript-Korrekturregeln angegeben.", NameOf(path))
        End If

        ' A missing file is not an error; an empty document is returned instead.
        If Not File.Exists(path) Then
            Return New TranscriptRuleDocument()
        End If

        Dim serializer As New XmlSerializer(GetType(TranscriptRuleDocument))
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim document = TryCast(serializer.Deserialize(stream), TranscriptRuleDocument)
            If document Is Nothing Then
                Return New TranscriptRuleDocument()
            End If

            ' If deserialization leaves Rules null, an empty list replaces it.
            If document.Rules Is Nothing Then
                document.Rules = New List(Of TranscriptRule)()
            End If

            Return document
        End Using
    End Function

    Public Shared Sub Save(path As String, document As TranscriptRuleDocument)
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Kein Pfad für die Transkript-Korrekturregeln angegeben.", NameOf(path))
        End If

        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        Dim fullPath As String = System.IO.Path.GetFullPath(path)
        Dim directoryPath As String = System.IO.Path.GetDirectoryName(fullPath)
        ' GetDirectoryName yields null for a root path such as C:\, which is rejected here.
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Throw New InvalidDataException("Der Zielordner der Korrekturregeln ist ungültig.")
        End If

        Directory.CreateDirectory(directoryPath)

        ' The GUID suffix keeps concurrent saves to the same target from colliding.
        Dim tempPath As String = fullPath & ".tmp-" & Guid.NewGuid().ToString("N")
        Try
            Dim writerSettings As New XmlWriterSettings() With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .NewLineChars = Environment.NewLine,
                .NewLineHandling = NewLineHandling.Entitize
            }

            Dim serializer As New XmlSerializer(GetType(TranscriptRuleDocument))
            Using writer As XmlWriter = XmlWriter.Create(tempPath, writerSettings)
                serializer.Serialize(writer, document)
            End Using

            If File.Exists(fullPath) Then
                Try
                    ' Replace swaps the files without keeping a backup; on IOException or an
                    ' unsupported platform, the temp file is copied over the target instead.
                    File.Replace(tempPath, fullPath, Nothing)
                Catch ex As IOException
                    File.Copy(tempPath, fullPath, True)
                Catch ex As PlatformNotSupportedException
                    File.Copy(tempPath, fullPath, True)
                End Try
            Else
                File.Move(tempPath, fullPath)
            End If
        Finally
            ' Removes the temp file left by a failed write or by the copy fallback.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub
End Class
End Namespace
