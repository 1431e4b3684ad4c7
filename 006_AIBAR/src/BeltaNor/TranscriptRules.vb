' Defines transcript correction rules as XML-serializable objects and a store that reads and
' writes them as one XML document. TranscriptRuleDocument is the root and holds the list of
' TranscriptRule entries, whose properties map to XML attributes or child elements. Load tolerates
' a missing or empty file by returning an empty document, and it guarantees that Rules is never
' Nothing. Save serializes to a uniquely named temporary file first and only then moves or
' replaces it onto the target, so an existing file is overwritten only after serialization has
' finished. TranscriptCommandMatch pairs a rule with two strings and turns Nothing into empty
' strings.
Option Explicit On

Imports AI_BAR
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace Global.BeltaNor
''' <summary>
''' Values are stored by member name in the Action attribute, so renaming a member stops older files
''' from loading.
''' </summary>
Public Enum TranscriptRuleAction
    TextReplacement
    TextReplacementWithArguments
    DeleteText
    Command
End Enum

Public Class TranscriptRule
    <XmlAttribute>
    Public Property Enabled As Boolean = True
    <XmlAttribute>
    Public Property Action As TranscriptRuleAction = TranscriptRuleAction.TextReplacement
    <XmlElement>
    Public Property Patterns As String = String.Empty
    <XmlElement>
    Public Property Replacement As String = String.Empty
    <XmlElement>
    Public Property Arguments As String = String.Empty
    <XmlElement>
    Public Property Description As String = String.Empty
    <XmlAttribute>
    Public Property Tolerance As Integer
    <XmlAttribute>
    Public Property MatchInsideWords As Boolean = True
End Class

Public NotInheritable Class TranscriptCommandMatch

    ''' <summary>
    ''' Only the strings are normalized; rule is stored unchecked and may be Nothing.
    ''' </summary>
    Public Sub New(rule As TranscriptRule, lastWhisper As String, bausteinName As String)
        _Rule = rule
        _LastWhisper = If(lastWhisper, String.Empty)
        _BausteinName = If(bausteinName, String.Empty)
    End Sub

    Public ReadOnly Property Rule As TranscriptRule

    Public ReadOnly Property LastWhisper As String

    Public ReadOnly Property BausteinName As String

End Class

<XmlRoot("TranscriptRules")>
Public Class TranscriptRuleDocument
    <XmlAttribute>
    Public Property Version As Integer = 3
    <XmlArray("Rules"), XmlArrayItem("Rule")>
    Public Property Rules As New List(Of TranscriptRule)
End Class

Public NotInheritable Class TranscriptRuleStore
    ''' <summary>
    ''' The private constructor allows only the shared Load and Save members to be used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Load(path As String) As TranscriptRuleDocument
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Kein Pfad für die Transkript-Korrekturregeln angegeben.", NameOf(path))
        End If

        ' A missing file gives an empty rule set, not an exception.
        If Not File.Exists(path) Then
            Return New TranscriptRuleDocument()
        End If

        Dim serializer As New XmlSerializer(GetType(TranscriptRuleDocument))
        ' FileShare.ReadWrite lets the file open while another handle still has it open for
        ' writing.
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim document = TryCast(serializer.Deserialize(stream), TranscriptRuleDocument)
            If document Is Nothing Then
                Return New TranscriptRuleDocument()
            End If

            ' This guard lets callers iterate Rules without a null check.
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

        ' A bare file name resolves against the current directory, so it still gets a folder; a
        ' root path has none and hits the exception.
        Dim targetPath = IO.Path.GetFullPath(path)
        Dim targetDirectory = IO.Path.GetDirectoryName(targetPath)
        If String.IsNullOrWhiteSpace(targetDirectory) Then
            Throw New InvalidDataException("Der Zielordner der Korrekturregeln ist ungültig.")
        End If

        Directory.CreateDirectory(targetDirectory)

        ' The temp file sits beside the target, for example "rules.xml.tmp-" plus 32 hex digits,
        ' so Replace and Move stay on one volume.
        Dim tempPath = targetPath & ".tmp-" & Guid.NewGuid().ToString("N")
        Try
            ' No BOM; Entitize escapes line breaks inside text so multiline patterns survive a
            ' reload.
            Dim settings As New XmlWriterSettings() With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .NewLineChars = Environment.NewLine,
                .NewLineHandling = NewLineHandling.Entitize
            }

            Dim serializer As New XmlSerializer(GetType(TranscriptRuleDocument))

            Using writer As XmlWriter = XmlWriter.Create(tempPath, settings)
                serializer.Serialize(writer, document)
            End Using

            If File.Exists(targetPath) Then
                Try
                    ' No backup is kept; if Replace fails with IOException or is unsupported, an
                    ' overwriting copy is used instead.
                    File.Replace(tempPath, targetPath, Nothing)
                Catch exIo As IOException
                    File.Copy(tempPath, targetPath, True)
                Catch exNotSupported As PlatformNotSupportedException
                    File.Copy(tempPath, targetPath, True)
                End Try
            Else
                File.Move(tempPath, targetPath)
            End If
        Finally
            ' After Replace or Move the temp file is gone; it remains only after the copy fallback
            ' or a failure.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub

End Class
End Namespace
