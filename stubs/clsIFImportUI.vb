' Stand-in for the capture device library's interface class: the image types it captures.
Namespace MUGPDAIFImportUI

    Public Class clsIFImportUI

        Public Enum MUGPDAImageType
            ImageTypeFPF
        End Enum

    End Class

End Namespace
