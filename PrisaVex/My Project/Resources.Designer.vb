Namespace My.Resources
    ''' <summary>
    ''' The engine's embedded files: the trap folders' bait picture and document.
    ''' </summary>
    Friend Module Resources
        Private Function Stream(name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("PrisaVex." & name)
        End Function

        Friend ReadOnly Property Idummy As Drawing.Bitmap
            Get
                Return New Drawing.Bitmap(Stream("Idummy.png"))
            End Get
        End Property

        Friend ReadOnly Property Wdummy As Byte()
            Get
                Using data As New IO.MemoryStream
                    Stream("Wdummy.docx").CopyTo(data)
                    Return data.ToArray()
                End Using
            End Get
        End Property
    End Module
End Namespace
