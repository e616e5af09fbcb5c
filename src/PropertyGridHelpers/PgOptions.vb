Namespace PropertyGridHelpers
    ''' <summary>
    ''' Copies the settings other than LastFileUsed into a separate object at construction; setting
    ''' its properties changes only this object, never My.Settings, so each new PgOptions starts
    ''' from the settings as they are then.
    ''' </summary>
    Public Class PgOptions

        Public Property LoadLastFile As Boolean = My.Settings.LoadLastFile
        ''' <summary>
        ''' No range check, so zero or negative line counts pass straight through.
        ''' </summary>
        Public Property ListMaxLines As Integer = My.Settings.ListMaxLines
        ''' <summary>
        ''' Changes type: the Byte port number becomes text, so 1 gives "COM1" and 12 gives "COM12".
        ''' </summary>
        Public Property ComPort As String = "COM" & My.Settings.ComPort
        Public Property BaudRate As Integer = My.Settings.BaudRate
        Public Property FlowControl As Boolean = My.Settings.FlowControl
        Public Property SimulationMode As Boolean = My.Settings.SimulationMode
        Public Property BroadcastStates As Boolean = My.Settings.BroadcastStates
        Public Property QuerySensors As Boolean = My.Settings.QuerySensors
        ''' <summary>
        ''' CBool on the stored text gives True for "True" and False for "False"; text that is
        ''' neither a Boolean nor a number throws InvalidCastException, and New fails.
        ''' </summary>
        Public Property ClearCtcEvents As Boolean = CBool(My.Settings.ClearCtcEvents)
        Public Property ForceSetState As Boolean = My.Settings.ForceSetState
        ''' <summary>
        ''' Ports are copied as plain Integer with no range check, with defaults of 8000 here and
        ''' 8001 for RemSignalrPort.
        ''' </summary>
        Public Property RemWcfPort As Integer = My.Settings.RemWcfPort
        Public Property RemAllowHostWcfEngine As Boolean = My.Settings.RemAllowHostWcfEngine
        Public Property RemAllowHostWcfLoconet As Boolean = My.Settings.RemAllowHostWcfLoconet
        Public Property RemSignalrPort As Integer = My.Settings.RemSignalrPort
        Public Property RemAllowHostSignalr As Boolean = My.Settings.RemAllowHostSignalr
        ''' <summary>
        ''' Zoom values pass through unchecked, so a ZoomIncrement of 0 stays 0.
        ''' </summary>
        Public Property DefaultZoomLevel As Double = My.Settings.DefaultZoomLevel
        Public Property ZoomIncrement As Double = My.Settings.ZoomIncrement

        ''' <summary>
        ''' Unlike the auto properties above, each colour has a Friend field, so code in the same
        ''' assembly can change it without going through the property.
        ''' </summary>
        Friend _sctBackColor As Color = My.Settings.BackColor
        ''' <summary>
        ''' Get and Set only read and store the field, with no validation and no change
        ''' notification, so a grid edit and a direct field write give the same result.
        ''' </summary>
        Public Property BackColor As Color
            Get
                Return _sctBackColor
            End Get
            Set(value As Color)
                _sctBackColor = value
            End Set
        End Property

        ''' <summary>
        ''' Field initializers run in declaration order at New, each reading My.Settings once, so
        ''' the colours are a snapshot like the values above.
        ''' </summary>
        Friend _sctGridColor As Color = My.Settings.GridColor
        Public Property GridColor As Color
            Get
                Return _sctGridColor
            End Get
            Set(value As Color)
                _sctGridColor = value
            End Set
        End Property

        Friend _sctTurnoutSetColor As Color = My.Settings.TurnoutSetColor
        Public Property TurnoutSetColor As Color
            Get
                Return _sctTurnoutSetColor
            End Get
            Set(value As Color)
                _sctTurnoutSetColor = value
            End Set
        End Property

        Friend _sctTurnoutPendingColor As Color = My.Settings.TurnoutPendingColor
        Public Property TurnoutPendingColor As Color
            Get
                Return _sctTurnoutPendingColor
            End Get
            Set(value As Color)
                _sctTurnoutPendingColor = value
            End Set
        End Property

        Friend _sctTrackNoBlockColor As Color = My.Settings.TrackNoBlockColor
        Public Property TrackNoBlockColor As Color
            Get
                Return _sctTrackNoBlockColor
            End Get
            Set(value As Color)
                _sctTrackNoBlockColor = value
            End Set
        End Property

        Friend _sctTurnoutLockedColor As Color = My.Settings.TurnoutLockedColor
        Public Property TurnoutLockedColor As Color
            Get
                Return _sctTurnoutLockedColor
            End Get
            Set(value As Color)
                _sctTurnoutLockedColor = value
            End Set
        End Property

        Friend _sctFreeBlockColor As Color = My.Settings.FreeBlockColor
        Public Property FreeBlockColor As Color
            Get
                Return _sctFreeBlockColor
            End Get
            Set(value As Color)
                _sctFreeBlockColor = value
            End Set
        End Property

        Friend _sctResBlockColor As Color = My.Settings.ResBlockColor
        Public Property ResBlockColor As Color
            Get
                Return _sctResBlockColor
            End Get
            Set(value As Color)
                _sctResBlockColor = value
            End Set
        End Property

        Friend _sctResOccBlockColor As Color = My.Settings.ResOccBlockColor
        Public Property ResOccBlockColor As Color
            Get
                Return _sctResOccBlockColor
            End Get
            Set(value As Color)
                _sctResOccBlockColor = value
            End Set
        End Property

        Friend _sctOccBlockColor As Color = My.Settings.OccBlockColor
        Public Property OccBlockColor As Color
            Get
                Return _sctOccBlockColor
            End Get
            Set(value As Color)
                _sctOccBlockColor = value
            End Set
        End Property

        ''' <summary>
        ''' SelectionColor follows the same pattern; a colour added here needs its own field,
        ''' property and My.Settings counterpart to be copied.
        ''' </summary>
        Friend _sctSelectionColor As Color = My.Settings.SelectionColor
        Public Property SelectionColor As Color
            Get
                Return _sctSelectionColor
            End Get
            Set(value As Color)
                _sctSelectionColor = value
            End Set
        End Property

    End Class
End Namespace
