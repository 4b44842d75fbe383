' Stand-in for the automation system's process graphics assemblies: a display (Element) is
' plain data that the aspect holds. It is replaced by the real assemblies on a station.
Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.Types

Namespace ABB.xA.ProcessGraphics.Types

    Public Interface IElementInstanceReference
    End Interface

    Public Interface IGenericElementId
    End Interface

    Public Enum OperationalMode
        Design
        Monitor
    End Enum

End Namespace

Namespace ABB.xA.ProcessGraphics.Adapter.Implementation

    Public Class SystemAccessAdapter
        Implements IDisposable

        Public Sub New(ByVal context As System800xA, ByVal aspectId As Guid, ByVal mode As OperationalMode, ByVal options As Object)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ABB.xA.ProcessGraphics.GDLSupport

    Public Class ElementStorage
        Implements IDisposable

        Public Sub New(ByVal objectManager As IDisposableObjectManager)
        End Sub

        ''' <summary>The display that the aspect holds.</summary>
        Public Function GetElement(ByVal aspect As IAspect) As Object
            Return DirectCast(aspect, Afw.Interop.ABBObjectAutomationInterfaces.ABBAspect).Element
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ABB.xA.ProcessGraphics.Design

    ''' <summary>A text that is presented as it is, whatever the options.</summary>
    Public Class Expression
        Private ReadOnly text As String

        Public Sub New(ByVal text As String)
            Me.text = text
        End Sub

        Public Function GetPresentation(ByVal ParamArray options() As Boolean) As String
            Return text
        End Function
    End Class

    Public Class ExpressionVariable
        Public Property Name As String
        Public Property Expression As Expression
    End Class

    Public Class DynamicProperty
        Public Property Name As String
        Public Property Value As Expression
    End Class

    Public Class DynamicPropertiesItem
        Public Property Name As String
        Public Property TypeName As String
        Public ReadOnly Property Properties As New List(Of DynamicProperty)
    End Class

    Public Class Element
        Public Property Width As Double
        Public Property Height As Double
        Public Property CustomView As New Expression("")
        Public Property PresentationMode As String
        Public Property ObjectAware As Boolean
        Public ReadOnly Property ExpressionVariables As New List(Of ExpressionVariable)
        ''' <summary>The graphic items of each view.</summary>
        Public ReadOnly Property Views As New List(Of List(Of Object))
        Public Property CurrentView As Integer

        Public Function GetCustomViewSelection() As Expression
            Return CustomView
        End Function

        Public ReadOnly Property NumberOfViews As Integer
            Get
                Return Views.Count
            End Get
        End Property

        ''' <summary>The graphic items of the current view.</summary>
        Public ReadOnly Property GraphicItems As List(Of Object)
            Get
                Return Views(CurrentView)
            End Get
        End Property
    End Class

End Namespace
