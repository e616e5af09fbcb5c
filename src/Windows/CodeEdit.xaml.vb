Imports RRAutoLib.CTC

Namespace Windows
    Partial Public Class CodeEdit

        ''' <summary>
        ''' Fills the editor from the CTC service's layout text, not from the file.
        ''' </summary>
        Private Sub CodeEdit_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
            Document._objCodeEditor.Text = CtcService.LayoutText
            Document.Path = My.Settings.LastFileUsed
        End Sub

        Friend Sub Commit() Handles Me.Closing
            ' Comparing first means that closing an unchanged editor leaves LayoutIsDirty as it
            ' was.
            If Document._objCodeEditor.Text <> CtcService.LayoutText Then
                CtcService.LayoutText = Document._objCodeEditor.Text
                My.Application.LayoutIsDirty = True
            End If
        End Sub

        Private Sub ReloadLayout()
            ' DirectCast needs Owner to be a Main window: another type throws
            ' InvalidCastException, and a missing owner gives NullReferenceException.
            DirectCast(Owner, Main).ReloadLayout(Me)
        End Sub

    End Class
End Namespace
