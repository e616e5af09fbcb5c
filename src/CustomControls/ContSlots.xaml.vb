' Works out how many LocoNet slots the command station has, lists one row per slot, and keeps
' reading every slot until the control unloads. On initialization it requests slot 127. An options
' reply is matched against entries 59, 60, 61 and 44 of CommandStationOps to choose a count. A
' long acknowledge leads to a second request for slot 0, and that reply's IsIntellibox flag
' decides the count. PollSlots then reads the rows in order once a second and refreshes the list.
Imports System.Windows
Imports RRAutoLib.CTC
Imports RRAutoLib.Loconet

Namespace CustomControls
Partial Public Class ContSlots

    Private Async Sub ContSlots_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized

        ' A count of 0 means no detection has succeeded yet.
        If _bytSlotCount = 0 Then

            ' The type of the reply decides the detection path: no reply, a PkComStatOps or a
            ' PkLongAck.
            Dim objReqSlotData As New PkReqSlotData(127)

            Await CtcService.LoconetService.TxPacket(objReqSlotData)

            Select Case True
                ' With no reply the count stays 0, so no rows are added, but polling still starts
                ' on the empty list.
                Case objReqSlotData.RxPacket Is Nothing

                Case TypeOf objReqSlotData.RxPacket Is PkComStatOps

                    Dim objComStatOps As PkComStatOps = DirectCast(objReqSlotData.RxPacket, PkComStatOps)
                    Dim objOps = objComStatOps.CommandStationOps

                    Select Case True
                        ' Select Case True takes the first case that matches, so the order of the
                        ' cases matters. Example: entries 59, 60 and 61 equal to Thrown, Closed,
                        ' Closed match this case, and entry 44 then picks 22 or 120.
                        Case (objOps(59) = SwitchState.Thrown And objOps(60) = SwitchState.Closed And objOps(61) = SwitchState.Closed) Or
                             (objOps(59) = SwitchState.Closed And objOps(60) = SwitchState.Thrown And objOps(61) = SwitchState.Closed)

                            ' If entry 44 is neither Thrown nor Closed, the count stays 0.
                            Select Case objOps(44)
                                Case SwitchState.Thrown
                                    _bytSlotCount = 22
                                Case SwitchState.Closed
                                    _bytSlotCount = 120
                            End Select

                        ' This case is reached only when the first case failed, so entry 59 may
                        ' hold any value here.
                        Case objOps(60) = SwitchState.Thrown And objOps(61) = SwitchState.Thrown
                            _bytSlotCount = 22

                        Case (objOps(59) = SwitchState.Thrown And objOps(60) = SwitchState.Closed And objOps(61) = SwitchState.Thrown) Or
                             (objOps(59) = SwitchState.Closed And objOps(60) = SwitchState.Closed And objOps(61) = SwitchState.Closed)
                            _bytSlotCount = 10

                        Case objOps(59) = SwitchState.Closed And objOps(60) = SwitchState.Closed And objOps(61) = SwitchState.Thrown
                            _bytSlotCount = 20

                        Case Else
                            ' For an unmatched combination the count stays 0 after the warning.
                            MessageBox.Show(My.Application.MainWindow, "Unknown command station.", My.Application.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End Select

                Case TypeOf objReqSlotData.RxPacket Is PkLongAck

                    ' The variable is reused for a request for slot 0, so the reply checks below
                    ' read this second packet.
                    objReqSlotData = New PkReqSlotData(0)

                    Await CtcService.LoconetService.TxPacket(objReqSlotData)

                    Select Case True
                        Case objReqSlotData.RxPacket Is Nothing

                        Case TypeOf objReqSlotData.RxPacket Is PkRdWrSlotData

                            Dim objRdWrSlotData As PkRdWrSlotData = DirectCast(objReqSlotData.RxPacket, PkRdWrSlotData)

                            If objRdWrSlotData.IsIntellibox Then
                                _bytSlotCount = 119
                            Else
                                MessageBox.Show(My.Application.MainWindow, "Unknown command station.", My.Application.Name, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                    End Select

            End Select

            BeginInit()

            ' The rows are numbered 1 to the count; a count of 0 adds none.
            For bytIndex As Byte = 1 To _bytSlotCount
                Items.Add(New ListItem(bytIndex))
            Next

            EndInit()

            ' PollSlots is not awaited. It returns at its first Await, so initialization finishes
            ' while polling goes on.
            PollSlots(Items)

        End If

    End Sub

    Private _bytSlotCount As Byte
    ''' <summary>
    ''' PollSlots reads this only at the start of each pass, so a pass already running completes
    ''' after unload.
    ''' </summary>
    Private _blnUnloaded As Boolean

    Private Sub ContSlots_Unloaded() Handles Me.Unloaded
        _blnUnloaded = True
    End Sub

    Private Async Sub PollSlots(objItems As ItemCollection)

        ' Each request is awaited before the next one is sent, so one pass takes as long as all
        ' its replies combined, plus the one second delay.
        Do Until _blnUnloaded
            For Each objItem As ListItem In objItems
                Dim objReqSlotData As New PkReqSlotData(objItem.Slot)
                Await CtcService.LoconetService.TxPacket(objReqSlotData)
                Dim objRdWrSlotData = TryCast(objReqSlotData.RxPacket, PkRdWrSlotData)
                ' BitConverter gives hyphenated hex such as "0A-1F-03". Any other reply type, or
                ' no reply, shows "no reply".
                objItem.Reply = If(objRdWrSlotData Is Nothing, "no reply", BitConverter.ToString(objRdWrSlotData.Data))
            Next
            ' ListItem raises no change events, so the view is refreshed to redraw the updated
            ' Reply strings.
            objItems.Refresh()
            Await Task.Delay(1000)
        Loop

    End Sub

    ''' <summary>
    ''' The row text comes from ToString.
    ''' </summary>
    Private Class ListItem
        Friend ReadOnly Slot As Byte
        Friend Reply As String

        Friend Sub New(bytSlot As Byte)
            Slot = bytSlot
        End Sub

        Public Overrides Function ToString() As String
            ' Before the first poll Reply is Nothing, which concatenates as empty: slot 5 shows
            ' "Slot 5: ".
            Return "Slot " & Slot & ": " & Reply
        End Function
    End Class

End Class
End Namespace
