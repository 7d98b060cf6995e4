' STAND-IN for Microsoft.VisualBasic's MsgBox, which throws PlatformNotSupportedException on .NET
' on Linux ("Method requires System.Windows.Forms"). It is compiled into eRacuniComm, so the
' library's MsgBox calls bind to it: it writes the title and the prompt to standard error instead
' of showing a dialog, and answers Ok.
Friend Module MsgBoxStandIn
    Friend Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional Title As Object = Nothing) As MsgBoxResult
        If Title IsNot Nothing Then Console.Error.WriteLine(Title)
        Console.Error.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function
End Module
