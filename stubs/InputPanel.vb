' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the handheld's soft keyboard. A desktop has
' no soft keyboard, so the panel only keeps whether it is enabled and takes no room on screen.
Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel

        Public Enabled As Boolean

    End Class

End Namespace
