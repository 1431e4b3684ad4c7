' Describes a file produced by a model, with its raw bytes and an optional source URL, and derives
' display text plus a lazily decoded image preview. The preview is decoded on the first read and
' cached, including a failed or non-image result, so changing Data or MimeType afterwards does not
' refresh it.
Imports System.IO
Imports System.Windows.Media.Imaging

Namespace Models

    Public NotInheritable Class ModelGeneratedFile

        Private _previewImage As BitmapSource
        Private _previewInitialized As Boolean

        Public Property FileName As String = String.Empty
        Public Property MimeType As String = "application/octet-stream"
        Public Property Data As Byte() = Array.Empty(Of Byte)()
        Public Property SourceUrl As String = String.Empty

        Public ReadOnly Property IsImage As Boolean
            Get
                Return (If(MimeType, String.Empty)).StartsWith("image/", StringComparison.OrdinalIgnoreCase) AndAlso
                       Data IsNot Nothing AndAlso
                       Data.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Uses binary units in steps of 1024: 1536 bytes gives 1.5 KB, 2621440 gives 2.5 MB and
        ''' 500 gives 500 Bytes; decimals follow the current culture.
        ''' </summary>
        Public ReadOnly Property DisplaySize As String
            Get
                Dim size = If(Data, Array.Empty(Of Byte)()).LongLength
                If size >= 1048576 Then
                    Return (size / 1024.0 / 1024.0).ToString("0.##") & " MB"
                ElseIf size >= 1024 Then
                    Return (size / 1024.0).ToString("0.#") & " KB"
                Else
                    Return size.ToString() & " Bytes"
                End If
            End Get
        End Property

        Public ReadOnly Property PreviewImage As BitmapSource
            Get
                If _previewInitialized Then
                    Return _previewImage
                End If

                ' Set before decoding, so even an exception not caught below leaves later reads
                ' returning Nothing.
                _previewInitialized = True

                If Not IsImage Then
                    Return Nothing
                End If

                Try
                    Using stream = New MemoryStream(Data, writable:=False)
                        Dim image = New BitmapImage()
                        image.BeginInit()
                        ' OnLoad decodes the whole image during EndInit, so the stream can be
                        ' disposed when Using ends.
                        image.CacheOption = BitmapCacheOption.OnLoad
                        image.StreamSource = stream
                        image.EndInit()
                        ' Freezing makes the bitmap read-only and usable from threads other than
                        ' the one that created it.
                        image.Freeze()
                        _previewImage = image
                    End Using
                Catch ex As NotSupportedException
                    _previewImage = Nothing
                Catch ex As IO.IOException
                    _previewImage = Nothing
                End Try

                Return _previewImage
            End Get
        End Property

    End Class
End Namespace
