' Stand-in for Divelements.SandRibbon, a commercial ribbon that no registry serves: its window is a plain Window.
Namespace Divelements.SandRibbon
    Public Class RibbonWindow
        Inherits System.Windows.Window
    End Class
End Namespace
