Imports System.IO
Imports System.Xml.Serialization

Namespace My
    ''' <summary>
    ''' XmlSerializer writes the whole object through its public read/write properties; elements
    ''' missing from an older file keep the initializer defaults below.
    ''' </summary>
    Public Class MySettings
        Private Shared ReadOnly _strFileName As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RRAuto", "Settings.xml")

        Public Property LastFileUsed As String
        Public Property LoadLastFile As Boolean = True
        Public Property ListMaxLines As Integer = 500
        ''' <summary>
        ''' Stored as a Byte number; PgOptions shows it as text, so 1 becomes "COM1".
        ''' </summary>
        Public Property ComPort As Byte = 1
        Public Property BaudRate As Integer = 57600
        Public Property FlowControl As Boolean = True
        Public Property SimulationMode As Boolean
        Public Property BroadcastStates As Boolean
        Public Property QuerySensors As Boolean
        ''' <summary>
        ''' Kept as text; PgOptions converts it with CBool, so it must hold "True", "False" or a
        ''' number, or building PgOptions throws InvalidCastException.
        ''' </summary>
        Public Property ClearCtcEvents As String = "False"
        Public Property ForceSetState As Boolean
        Public Property RemWcfPort As Integer = 8000
        Public Property RemAllowHostWcfEngine As Boolean
        Public Property RemAllowHostWcfLoconet As Boolean
        Public Property RemSignalrPort As Integer = 8001
        Public Property RemAllowHostSignalr As Boolean
        Public Property DefaultZoomLevel As Double = 1
        Public Property ZoomIncrement As Double = 0.1
        ''' <summary>
        ''' NotifySbColorChanged turns every Color property into a brush resource of the same name,
        ''' so a colour added here gets a resource too.
        ''' </summary>
        Public Property BackColor As Color = Colors.White
        Public Property GridColor As Color = Colors.LightGray
        Public Property TurnoutSetColor As Color = Colors.Lime
        Public Property TurnoutPendingColor As Color = Colors.Yellow
        Public Property TrackNoBlockColor As Color = Colors.Gray
        Public Property TurnoutLockedColor As Color = Colors.Blue
        Public Property FreeBlockColor As Color = Colors.Black
        Public Property ResBlockColor As Color = Colors.Green
        Public Property ResOccBlockColor As Color = Colors.Orange
        Public Property OccBlockColor As Color = Colors.Red
        Public Property SelectionColor As Color = Colors.Magenta

        Friend Shared Function Load() As MySettings
            ' A missing file gives defaults; an unreadable one makes Deserialize throw
            ' InvalidOperationException out of the first My.Settings access.
            If Not File.Exists(_strFileName) Then Return New MySettings
            Using objStream = File.OpenRead(_strFileName)
                Return CType(New XmlSerializer(GetType(MySettings)).Deserialize(objStream), MySettings)
            End Using
        End Function

        Public Sub Save()
            ' Creates the RRAuto folder on the first save and does nothing when the folder already
            ' exists.
            Directory.CreateDirectory(Path.GetDirectoryName(_strFileName))
            Using objStream = File.Create(_strFileName)
                Call New XmlSerializer(GetType(MySettings)).Serialize(objStream, Me)
            End Using
        End Sub
    End Class

    <HideModuleName>
    Module MySettingsProperty
        ''' <summary>
        ''' Loaded once, on first use; every reader shares this instance, and Save writes whatever
        ''' it holds at that moment.
        ''' </summary>
        Friend ReadOnly Property Settings As MySettings = MySettings.Load()
    End Module
End Namespace
