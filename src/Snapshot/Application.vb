Namespace Snapshot

Public Class Application
    Inherits System.Windows.Application

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each read builds a fresh AssemblyInfo for the assembly containing this code; nothing is
    ''' cached.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent()
        If Not _contentLoaded Then
            _contentLoaded = True
            Me.StartupUri = New System.Uri("Snapshot/MainWindow.xaml", System.UriKind.Relative)
            Dim resourceLocater As System.Uri = New System.Uri("/Aspect001;component/applicationmain.xaml", System.UriKind.Relative)
            Call System.Windows.Application.LoadComponent(Me, resourceLocater)
        End If
    End Sub

#Region ")  Declarations  ("

    ''' <summary>
    ''' Set on the first InitializeComponent call so that later calls skip the loading.
    ''' </summary>
    Private _contentLoaded As Boolean

#End Region

    <System.STAThreadAttribute(), _
     System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Shared Sub Main()
        Dim app As Snapshot.Application = New Snapshot.Application
        ' Must come before Run, so StartupUri and the markup are in place when the message loop
        ' starts.
        app.InitializeComponent()
        app.Run()
    End Sub

End Class

End Namespace
