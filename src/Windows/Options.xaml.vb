' Shows a fresh PgOptions in the window's property grid and, on OK, copies its values into
' My.Settings, pushing some of them straight to CtcService. If simulation mode changed, every
' local engine and every remote instance that is an Engine is unbound before the new mode is
' applied. Color settings are compared one by one so that a single color-change notification goes
' out only when at least one differs.
Imports System.Windows
Imports RRAuto.PropertyGridHelpers
Imports RRAutoLib.CTC
Imports RRAutoLib.Remoting

Namespace Windows
    Partial Public Class Options
        Inherits Window

        ''' <summary>
        ''' As an Async Sub, the settings after the simulation block and the Close call run only
        ''' once every awaited unbind has finished.
        ''' </summary>
        Private Async Sub Ok_Click(sender As Object, e As RoutedEventArgs)

            ' The grid's object is the one set in Options_Initialized, so the cast matches; any
            ' other type would make CType throw.
            Dim po As PgOptions = CType(PropertyGrid.SelectedObject, PgOptions)

            Dim sdv As My.MySettings = My.Settings

            sdv.LoadLastFile = po.LoadLastFile
            sdv.ListMaxLines = po.ListMaxLines
            ' A value such as "COM3" becomes "3" and then the byte 3; a leftover that is not a
            ' number from 0 to 255 throws.
            sdv.ComPort = CByte(po.ComPort.Replace("COM", ""))
            sdv.BaudRate = po.BaudRate
            sdv.FlowControl = po.FlowControl
            ' Bound slots are released while the old mode is still active, and only then is the
            ' mode switched.
            If sdv.SimulationMode <> po.SimulationMode Then
                For Each eng As Engine In CtcService.Engines
                    Await eng.UnbindSlot(False)
                Next

                ' Connections whose instance is not an Engine are skipped.
                For Each conn In RemService.Connections
                    Dim obj As Object = conn.RemInstance
                    If TypeOf obj Is Engine Then
                        Await CType(obj, Engine).UnbindSlot(False)
                    End If
                Next

                CtcService.SimulationMode = po.SimulationMode
                sdv.SimulationMode = po.SimulationMode
            End If

            sdv.BroadcastStates = po.BroadcastStates
            sdv.QuerySensors = po.QuerySensors
            sdv.ClearCtcEvents = CStr(po.ClearCtcEvents)
            sdv.ForceSetState = po.ForceSetState
            ' Written to both the stored setting and the running service, so it takes effect
            ' without a restart.
            CtcService.ForceSetState = po.ForceSetState

            sdv.RemWcfPort = po.RemWcfPort
            sdv.RemAllowHostWcfEngine = po.RemAllowHostWcfEngine
            sdv.RemAllowHostWcfLoconet = po.RemAllowHostWcfLoconet
            sdv.RemSignalrPort = po.RemSignalrPort
            sdv.RemAllowHostSignalr = po.RemAllowHostSignalr

            sdv.DefaultZoomLevel = po.DefaultZoomLevel
            sdv.ZoomIncrement = po.ZoomIncrement

            'keep color
            Dim blnColorChange As Boolean = False

            If sdv.BackColor <> po._sctBackColor Then sdv.BackColor = po._sctBackColor : blnColorChange = True
            If sdv.GridColor <> po._sctGridColor Then sdv.GridColor = po._sctGridColor : blnColorChange = True
            If sdv.TurnoutSetColor <> po._sctTurnoutSetColor Then sdv.TurnoutSetColor = po._sctTurnoutSetColor : blnColorChange = True
            If sdv.TurnoutPendingColor <> po._sctTurnoutPendingColor Then sdv.TurnoutPendingColor = po._sctTurnoutPendingColor : blnColorChange = True
            If sdv.TrackNoBlockColor <> po._sctTrackNoBlockColor Then sdv.TrackNoBlockColor = po._sctTrackNoBlockColor : blnColorChange = True
            If sdv.TurnoutLockedColor <> po._sctTurnoutLockedColor Then sdv.TurnoutLockedColor = po._sctTurnoutLockedColor : blnColorChange = True
            If sdv.FreeBlockColor <> po._sctFreeBlockColor Then sdv.FreeBlockColor = po._sctFreeBlockColor : blnColorChange = True
            If sdv.ResBlockColor <> po._sctResBlockColor Then sdv.ResBlockColor = po._sctResBlockColor : blnColorChange = True
            If sdv.ResOccBlockColor <> po._sctResOccBlockColor Then sdv.ResOccBlockColor = po._sctResOccBlockColor : blnColorChange = True
            If sdv.OccBlockColor <> po._sctOccBlockColor Then sdv.OccBlockColor = po._sctOccBlockColor : blnColorChange = True
            If sdv.SelectionColor <> po._sctSelectionColor Then sdv.SelectionColor = po._sctSelectionColor : blnColorChange = True

            ' One notification covers any number of changed colors.
            If blnColorChange = True Then
                My.Application.NotifySbColorChanged()
            End If
            sdv = Nothing
            Close()

        End Sub

        Private Sub Options_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
            PropertyGrid.SelectedObject = New PgOptions
        End Sub

    End Class
End Namespace
