' Focuses the code editor after a 30 ms delay and holds a Path string.
Namespace CustomControls
Partial Public Class ContScriptEditor

    Private Async Sub FocusCodeEditor()

        Await Task.Delay(30)

        _objCodeEditor.Focus()

    End Sub

    Public Property Path As String

End Class
End Namespace
