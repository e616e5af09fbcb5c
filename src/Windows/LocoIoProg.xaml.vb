' Reads and writes the 16 port configurations, the port states and the setup of a LocoIO device
' over LocoNet. The device is chosen by the address and sub-address text boxes. Each action first
' checks that these are from 1 to 127, and on failure shows a message and focuses the bad box. The
' port configurations live in a fixed array of 16 LvPortConfig wrappers shown in the list. A read
' replaces a wrapper's PortConfig and then rebuilds the property grid. Writes and resets end with
' a setup request, and a reply to it triggers a full re-read.
Imports RRAutoLib.CTC
Imports RRAutoLib.Loconet

Namespace Windows
Partial Public Class LocoIoProg

    ''' <summary>
    ''' Ports are requested one at a time in order. A port with no reply keeps its previous config.
    ''' </summary>
    Private Async Sub ReadPortConfigs()

        ' And does not short-circuit, so both checks run and two bad boxes show two messages.
        If DeviceAdrIsValid() And DeviceSubAdrIsValid() Then

            For bytPort As Byte = 1 To 16

                Dim objPacket As PkLocoIO = Await PkLocoIO.RequestConfig(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text), bytPort)

                If objPacket IsNot Nothing Then

                    Dim objPortConfig As PkLocoIO.PortConfig = DirectCast(objPacket.Read(), PkLocoIO.PortConfig)
                    ' The reply's own Port picks the array entry: for example, port 3 goes to
                    ' index 2.
                    Dim objLvPortConfig = _objLvPortConfigs(objPortConfig.Port - 1)

                    objLvPortConfig.PortConfig = objPortConfig
                    objLvPortConfig.NotifyConfigChanged()

                    ' The grid holds the PortConfig objects that were selected earlier, and the
                    ' wrapper now holds a new one, so the grid is rebuilt after each port.
                    RebuildPropertyGridSelectedObjects()

                End If

            Next

        End If

    End Sub

    Private Async Sub WritePortConfigs()

        If DeviceAdrIsValid() And DeviceSubAdrIsValid() Then

            ' Sends the configs in array order, port 1 to 16, and each WriteConfig call is made
            ' without Await.
            For Each objLvPortConfig In _objLvPortConfigs
                PkLocoIO.WriteConfig(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text), objLvPortConfig.PortConfig)
            Next

            ' A reply to the setup request leads to a re-read of all ports, so the list shows what
            ' the device now holds.
            RefreshPorts(Await PkLocoIO.RequestSetup(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text)))

        End If

    End Sub

    Private Async Sub ResetPortConfigs()

        If DeviceAdrIsValid() And DeviceSubAdrIsValid() Then

            For bytPort As Byte = 1 To 16

                ' Each port from 1 to 16 is reset to NotUsed.
                Dim objPortConfig As New PkLocoIO.PortConfig
                objPortConfig.Config = PkLocoIO.ConfigType.NotUsed
                objPortConfig.Port = bytPort

                PkLocoIO.WriteConfig(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text), objPortConfig)

            Next

            RefreshPorts(Await PkLocoIO.RequestSetup(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text)))

        End If

    End Sub

    Private Async Sub ReadPortStates()

        ' The states request takes only the address, so the sub-address is not checked here.
        If DeviceAdrIsValid() Then

            Dim objPacket As PkLocoIO = Await PkLocoIO.RequestStates(CtcService.LoconetService, CByte(DeviceAdr.Text))

            If objPacket IsNot Nothing Then

                ' Index 0 holds port 1, and the reply must carry at least 16 values.
                Dim bolStates As Boolean() = DirectCast(objPacket.Read(), Boolean())

                ChkPortState1.IsChecked = bolStates(0)
                ChkPortState2.IsChecked = bolStates(1)
                ChkPortState3.IsChecked = bolStates(2)
                ChkPortState4.IsChecked = bolStates(3)
                ChkPortState5.IsChecked = bolStates(4)
                ChkPortState6.IsChecked = bolStates(5)
                ChkPortState7.IsChecked = bolStates(6)
                ChkPortState8.IsChecked = bolStates(7)
                ChkPortState9.IsChecked = bolStates(8)
                ChkPortState10.IsChecked = bolStates(9)
                ChkPortState11.IsChecked = bolStates(10)
                ChkPortState12.IsChecked = bolStates(11)
                ChkPortState13.IsChecked = bolStates(12)
                ChkPortState14.IsChecked = bolStates(13)
                ChkPortState15.IsChecked = bolStates(14)
                ChkPortState16.IsChecked = bolStates(15)

            End If

        End If

    End Sub

    Private Async Sub ReadSetup()

        If DeviceAdrIsValid() And DeviceSubAdrIsValid() Then

            Dim objPacket As PkLocoIO = Await PkLocoIO.RequestSetup(CtcService.LoconetService, CByte(DeviceAdr.Text), CByte(DeviceSubAdr.Text))

            If objPacket IsNot Nothing Then

                Dim objSetup As PkLocoIO.Setup = DirectCast(objPacket.Read(), PkLocoIO.Setup)

                Version.Text = "Firmware version: " & CStr(objSetup.Version)
                ChkAltPushButtons.IsChecked = objSetup.AlternatePushButtons
                ChkServoMotorOutputs.IsChecked = objSetup.ServoMotorOutputs
                BlinkingRate.Text = CStr(objSetup.BlinkingRate)

            End If

        End If

    End Sub

    ''' <summary>
    ''' PortConfig is an auto property that raises no event on set, so NotifyConfigChanged must be
    ''' called after it is replaced for the list to redraw.
    ''' </summary>
    Public Class LvPortConfig
        Implements ComponentModel.INotifyPropertyChanged

        Public Property PortConfig As PkLocoIO.PortConfig
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Sub NotifyConfigChanged()
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(PortConfig)))
        End Sub
    End Class

    ''' <summary>
    ''' Built once with index i-1 holding port i. The array is never reassigned, so the ItemsSource
    ''' set at initialization stays bound.
    ''' </summary>
    Private ReadOnly _objLvPortConfigs As LvPortConfig() = Enumerable.Range(1, 16).Select(Function(i) New LvPortConfig With {.PortConfig = New PkLocoIO.PortConfig With {.Port = CByte(i)}}).ToArray()

    Private Sub LocoIoProg_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        LvPortConfigs.ItemsSource = _objLvPortConfigs
    End Sub

    Private Sub RebuildPropertyGridSelectedObjects()
        ' The grid edits the selected PortConfig objects themselves, so its edits are what
        ' WritePortConfigs later sends.
        PropertyGrid.SelectedObjects = LvPortConfigs.SelectedItems.Cast(Of LvPortConfig)().Select(Function(o) o.PortConfig).ToArray()
    End Sub

    Private Function DeviceAdrIsValid() As Boolean
        Return AdrIsValid(DeviceAdr, "address")
    End Function

    Private Function DeviceSubAdrIsValid() As Boolean
        Return AdrIsValid(DeviceSubAdr, "sub-address")
    End Function

    Private Function AdrIsValid(txtAdr As TextBox, strName As String) As Boolean
        Dim bytAdr As Byte
        ' TryParse rejects text that is not a number from 0 to 255, and the range test then
        ' narrows it: "0" and "200" both fail.
        If Byte.TryParse(txtAdr.Text, bytAdr) AndAlso bytAdr >= 1 AndAlso bytAdr <= 127 Then Return True
        MessageBox.Show(Me, "The device " & strName & " must be a whole number from 1 to 127.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        txtAdr.Focus()
        Return False
    End Function

    Private Sub RefreshPorts(objPacket As PkLocoIO)
        ' Nothing means the device gave no setup reply, and then nothing is re-read.
        If objPacket IsNot Nothing Then ReadPortConfigs()
    End Sub

End Class
End Namespace
