Imports System.Windows.Threading
Imports RRAutoLib.CTC

Class Application

    Public ReadOnly Property Name As String = "RRAuto"
    Public Property LayoutIsDirty As Boolean
    Public Property AppMode As AppMode

    ''' <summary>
    ''' The empty delegate at Background priority returns only after higher-priority queued work,
    ''' such as rendering and input, has run, so pending UI updates are applied first.
    ''' </summary>
    Public Shared Sub DoEvents()
        Current.Dispatcher.Invoke(Sub()
                                  End Sub, DispatcherPriority.Background)
    End Sub

    ' One brush per colour setting, keyed by the setting's name, for DynamicResource users.
    Public Sub NotifySbColorChanged()
        ' Each entry gets a new brush so DynamicResource users refresh; call this again after a
        ' colour setting changes, since a brush holds its own copy of the Color value.
        For Each objProperty In GetType(My.MySettings).GetProperties().Where(Function(p) p.PropertyType Is GetType(Color))
            Resources(objProperty.Name) = New SolidColorBrush(CType(objProperty.GetValue(My.Settings), Color))
        Next
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Pushes the two saved switches into the CTC service's shared state at startup.
        CtcService.SimulationMode = My.Settings.SimulationMode
        CtcService.ForceSetState = My.Settings.ForceSetState
        NotifySbColorChanged()
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        My.Settings.Save()
    End Sub

End Class

Public Enum AppMode
    Design
    Operation
End Enum
