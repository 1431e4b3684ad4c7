Namespace Global.My.Resources
    ''' <summary>
    ''' AI-HOTKEY's MINIMSG, linked here as source, reads its image as Global.My.Resources.Resources.Anim17
    ''' (AI-HOTKEY has no root namespace); here it is AI-TRANSCRIPT's own resource of that name.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property Anim17() As System.Drawing.Bitmap
            Get
                Return Global.AI_TRANSCRIPT.My.Resources.Anim17
            End Get
        End Property
    End Module
End Namespace
