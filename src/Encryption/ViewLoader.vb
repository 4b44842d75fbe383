Namespace Encryption
''' <summary>
''' This Class opens a graphics viewer on a display in monitor mode.
''' </summary>
Friend NotInheritable Class ViewLoader

    ''' <summary>
    ''' Creates the viewer for the display and hands it back
    ''' </summary>
    ''' <param name="systemAccess">Adapter opened on the display's aspect</param>
    ''' <param name="viewer">Receives the new viewer</param>
    ''' <param name="elementId">Id of the display's element</param>
    ''' <param name="messageCallback">Receives the viewer's messages</param>
    Protected Friend Sub InitializeMonitor(ByVal systemAccess As ABB.xA.ProcessGraphics.Adapter.Implementation.SystemAccessAdapter, ByRef viewer As AfwDynamicGraphics.GraphicsViewerControl, ByVal elementId As Object, ByVal messageCallback As AfwDynamicGraphics.DisplayMessage)
        viewer = New AfwDynamicGraphics.GraphicsViewerControl(systemAccess, ABB.xA.ProcessGraphics.Types.OperationalMode.Monitor, elementId, messageCallback)
    End Sub
End Class

End Namespace
