Imports System.IO
Imports System.Windows
Imports Divelements.SandRibbon
Imports RRAutoLib
Imports RRAutoLib.CTC

Namespace Windows
    Partial Public Class Main
        Inherits RibbonWindow

#Region "Form Closing"

        ''' <summary>
        ''' Returns False only when the user cancels the save prompt, which keeps the window open;
        ''' every other path tears down the layout and returns True.
        ''' </summary>
        Private Async Function ContinueMainWinClosing() As Task(Of Boolean)
            If Not SaveChangesAndCloseContents() Then Return False

            Application.DoEvents() 'let any pending UI events be handled before stopping

            ' Speech recognition and the CTC service are stopped only in Operation mode.
            If My.Application.AppMode = AppMode.Operation Then
                SpeechRecService.Stop()
                CtcService.Stop()
            End If
            ' This runs in both modes, after every tab and editor has been closed, and before the
            ' layout content is written below.
            Await CtcService.DisposeLayout()

            ' Layout content is written beside the last file with an .rrs extension, so yard.rra
            ' gives yard.rrs. A failed save is shown but does not stop the window closing.
            If My.Settings.LastFileUsed <> Nothing Then
                Dim strLastFileUsed As String = Path.ChangeExtension(My.Settings.LastFileUsed, ".rrs")
                Try
                    CtcService.SaveLayout(strLastFileUsed, SerializationContent.Layout)
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, My.Application.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End Try
            End If

            Return True
        End Function

#End Region

#Region "Layouts"

        ''' <summary>
        ''' Passing Nothing starts an empty layout, but only once the current one has unloaded.
        ''' </summary>
        Friend Async Sub NewLayout()
            If Await UnLoadLayout() Then LoadLayout(Nothing)
        End Sub

        ''' <summary>
        ''' Cancelling the file dialog, or cancelling the save prompt in UnLoadLayout, leaves the
        ''' current layout loaded.
        ''' </summary>
        Friend Async Sub LoadLayout()
            Dim dlgOpen As New System.Windows.Forms.OpenFileDialog()
            With dlgOpen
                .DefaultExt = "rra"
                .Filter = "Railroad Automation Files (*.rra)|*.rra|All Files (*.*)|*.*"
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

                If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    If Await UnLoadLayout() Then LoadLayout(.FileName)
                End If
            End With

            ' Focus is taken back after either outcome, because the file dialog is a Windows Forms
            ' dialog.
            Focus()
        End Sub

        ''' <summary>
        ''' The path is read only after UnLoadLayout has closed every CodeEdit, including edCurrent.
        ''' </summary>
        Friend Async Sub ReloadLayout(edCurrent As CodeEdit)
            If Await UnLoadLayout() Then LoadLayout(edCurrent.Document.Path)
        End Sub

#End Region

#Region "Loconet"

        Private Async Sub LocoBufferReport()
            ' Sent as a request; the reply, if one arrives, is expected in RxPacket as a
            ' peer-transfer packet.
            Dim pk As New Loconet.PkBusy
            Await CtcService.LoconetService.TxPacket(pk)

            ' Without a reply RxPacket stays Nothing and no report is shown.
            If pk.RxPacket IsNot Nothing Then

                ' CType throws InvalidCastException if the reply is of another packet type.
                Dim pkPeer As Loconet.PkPeerXfer = CType(pk.RxPacket, Loconet.PkPeerXfer)

                ' Each version part is one nibble, so Data(1) = &H23 gives "2.3". Each count is
                ' three bytes, high byte first, so 1, 2, 3 gives 66051.
                MessageBox.Show(Me, String.Format("Version: {0}.{1}.{2}.{3}", pkPeer.Data(1) >> 4, pkPeer.Data(1) And &HF, pkPeer.Data(5) >> 4, pkPeer.Data(5) And &HF) _
                                & Environment.NewLine & "Bad Frames Count: " & (CInt(pkPeer.Data(2)) << 16 Or CInt(pkPeer.Data(3)) << 8 Or pkPeer.Data(4)) _
                                & Environment.NewLine & "Collisions Count: " & (CInt(pkPeer.Data(6)) << 16 Or CInt(pkPeer.Data(7)) << 8 Or pkPeer.Data(8)),
                                "LocoBuffer Report", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub

#End Region

#Region "Contents"

        ''' <summary>
        ''' Set only after ContinueMainWinClosing returns True, so the second pass through
        ''' Main_Closing is not cancelled again.
        ''' </summary>
        Private _blnClosing As Boolean

        ''' <summary>
        ''' Async Sub returns to WPF at its first Await, so the close is cancelled up front; once
        ''' the teardown finishes, the flag is set and Close() runs this handler again, which now
        ''' returns early and lets the window close. If the user cancels, the window stays open.
        ''' </summary>
        Private Async Sub Main_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
            If _blnClosing Then Return
            e.Cancel = True
            If Await ContinueMainWinClosing() Then
                _blnClosing = True
                Close()
            End If
        End Sub

        Private Sub Main_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' At startup the last file is reloaded only when the option is set and the file still
            ' exists; otherwise Nothing starts an empty layout.
            LoadLayout(If(My.Settings.LoadLastFile AndAlso File.Exists(My.Settings.LastFileUsed), My.Settings.LastFileUsed, Nothing))
        End Sub

        Private Sub CommitAllScriptEdits()
            ' Only editors owned by this window are found, which is why every editor is opened
            ' with Owner = Me.
            For Each edCodeEdit In OwnedWindows.OfType(Of CodeEdit)()
                edCodeEdit.Commit()
            Next
        End Sub

        Private Sub CloseAllContents()
            Tabs.Items.Clear()
            ' The owned editors are copied into a list first, so closing them cannot change the
            ' sequence being enumerated.
            For Each edCodeEdit In OwnedWindows.OfType(Of CodeEdit)().ToList()
                edCodeEdit.Close()
            Next
        End Sub

        Private Sub EditLayout()
            Call New CodeEdit With {.Owner = Me}.Show()
        End Sub

        Private Sub ShowSlots()
            ' Add returns the new tab's index, so the new tab is selected. Each call adds another
            ' Slots tab.
            Tabs.SelectedIndex = Tabs.Items.Add(New TabItem With {.Header = "Slots", .Content = New CustomControls.ContSlots})
        End Sub

        Private Sub ShowLocoIoProg()
            Call New LocoIoProg With {.Owner = Me}.Show()
        End Sub

        Private Sub ShowOptions()
            Call New Options With {.Owner = Me}.ShowDialog()
        End Sub

        Private Sub SetAppMode()
            ' The CTC service starts before speech recognition and stops after it, the same order
            ' used when closing.
            If MnuOperationMode.IsChecked Then
                My.Application.AppMode = AppMode.Operation
                CtcService.Start()
                SpeechRecService.Start()
            Else
                My.Application.AppMode = AppMode.Design
                SpeechRecService.Stop()
                CtcService.Stop()
            End If
        End Sub

#End Region

#Region "Layout Files"

        Private Function SaveChangesAndCloseContents() As Boolean
            CommitAllScriptEdits() 'write any outstanding edit control changes

            ' The prompt appears only for unsaved changes; Yes is the default button.
            If My.Application.LayoutIsDirty Then
                Select Case MessageBox.Show(Me, "Save changes to this layout?", My.Application.Name, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning, MessageBoxResult.Yes)
                    ' Choosing No falls through and discards the changes.
                    Case MessageBoxResult.Yes : SaveLayout()
                    Case MessageBoxResult.Cancel : Return False
                End Select
            End If
            ' Reached after Yes and after No, so open tabs and editors are closed either way.
            CloseAllContents()
            Return True
        End Function

        ''' <summary>
        ''' Shared by NewLayout, LoadLayout and ReloadLayout. False means the user cancelled, and
        ''' the current layout stays loaded.
        ''' </summary>
        Private Async Function UnLoadLayout() As Task(Of Boolean)
            If Not SaveChangesAndCloseContents() Then Return False
            Await CtcService.DisposeLayout()
            Return True
        End Function

        Friend Sub LoadLayout(strFileName As String)
            ' The file name and the dirty flag are updated only after this call returns, so if
            ' loading throws they keep their previous values.
            CtcService.LoadLayout(strFileName)
            ' A new layout stores Nothing here, so its first SaveLayout asks for a file name.
            My.Settings.LastFileUsed = strFileName
            My.Application.LayoutIsDirty = False
        End Sub

        Friend Sub SaveLayout()
            CommitAllScriptEdits()
            ' A file name is asked for only when the layout has none yet. Cancelling returns
            ' without saving and leaves the layout marked dirty.
            If My.Settings.LastFileUsed = Nothing Then
                Dim dlgSave As New System.Windows.Forms.SaveFileDialog With {.DefaultExt = "rra", .Filter = "Railroad Automation Files (*.rra)|*.rra|All Files (*.*)|*.*"}
                If dlgSave.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return
                My.Settings.LastFileUsed = dlgSave.FileName
            End If
            CtcService.SaveLayout(My.Settings.LastFileUsed, SerializationContent.Layout)
            ' The dirty flag is cleared only if the write above did not throw.
            My.Application.LayoutIsDirty = False
        End Sub

#End Region

    End Class
End Namespace
