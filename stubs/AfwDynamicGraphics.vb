' Stand-in for the automation system's graphics viewer: a WPF control that draws nothing of
' its own. It is replaced by the real assembly on a station.
Imports System.Windows
Imports System.Windows.Controls
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports ABB.xA.ProcessGraphics.Types

Namespace AfwDynamicGraphics

    Public Enum DisplayMessageType
        Information
    End Enum

    Public Delegate Sub DisplayMessage(ByVal type As DisplayMessageType, ByVal domain As String, ByVal msg As String, ByVal scope As Boolean, ByVal lifespan As Boolean)

    Public Interface IViewPanelHost
        Function DewHost() As Window
        Sub OnZoomFactorChanged(ByVal zoomFactor As Single)
        Function IsActiveForm() As Boolean
        Function IsIconic() As Boolean
        Function IsVisible() As Boolean
    End Interface

    Public Class GraphicsViewerControl
        Inherits UserControl
        Implements IDisposable

        Public Sub New(ByVal context As SystemAccessAdapter, ByVal mode As OperationalMode, ByVal elementId As Object, ByVal message As DisplayMessage)
            Me.Context = context
        End Sub

        Public ReadOnly Property Context As SystemAccessAdapter

        ''' <summary>Brings the view to the front; the stand-in has a single view.</summary>
        Public Sub ActionTopOfTabs()
        End Sub

        ''' <summary>The stand-in asks nothing of its host.</summary>
        Public Sub SetHost(ByVal host As IViewPanelHost)
        End Sub

        Public Sub Resize(ByVal size As Size)
            Width = size.Width
            Height = size.Height
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
