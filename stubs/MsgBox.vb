' Stand-in for Visual Basic's MsgBox, which needs Windows Forms: it writes the title and the
' prompt to the console and answers OK. Being in the global namespace, it binds before
' Microsoft.VisualBasic's.
Public Module MessageBoxStandIn
    Public Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional Title As Object = Nothing) As MsgBoxResult
        Console.WriteLine("{0}: {1}", Title, Prompt)
        Return MsgBoxResult.Ok
    End Function
End Module
