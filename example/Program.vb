''' <summary>
''' Starts BrateBex the way the handheld program does: sets clsBrateBex's properties from
''' Name=Value arguments (for example D_ID=1 Local=1) and calls Display.
''' </summary>
Module Program

    Sub Main(ByVal sArgs() As String)
        Dim oBrateBex As New BrateBex.clsBrateBex
        For Each sArg As String In sArgs
            Dim nEquals As Integer = sArg.IndexOf("="c)
            CallByName(oBrateBex, sArg.Substring(0, nEquals), CallType.Let, sArg.Substring(nEquals + 1))
        Next
        oBrateBex.Display()
    End Sub

End Module
