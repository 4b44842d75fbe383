' Stand-in for the automation system's core assemblies: both ways in see the one in-memory
' system of ABBSystems.DefaultSystem. It is replaced by the real assemblies on a station.
Imports Afw.Interop.ABBObjectAutomationInterfaces

Namespace ABB.xA.Core

    Public Class System800xA
        Private Shared ReadOnly Current As New System800xA

        Public Shared Function GetCurrent() As System800xA
            Return Current
        End Function
    End Class

    Public Class AspectRef
        Public Sub New(ByVal objectId As Guid, ByVal aspectId As Guid)
            Me.ObjectId = objectId
            Me.AspectId = aspectId
        End Sub

        Public ReadOnly Property ObjectId As Guid
        Public ReadOnly Property AspectId As Guid
    End Class

End Namespace

Namespace ABB.xA.Core.AspectObjects

    Public Interface IAspect
        ReadOnly Property Id As Guid
    End Interface

    Public Interface IDisposableObjectManager
        Inherits IDisposable
        ReadOnly Property AspectObjectsOperations As AspectObjectsOperations
        ReadOnly Property Context As System800xA
    End Interface

    Public Class AspectObjectsOperations
        Public Function GetAspect(ByVal objectId As Guid, ByVal aspectId As Guid) As IAspect
            Return ABBSystem.Current.FindAspect(objectId, aspectId)
        End Function
    End Class

    Public NotInheritable Class ObjectManagerFactory
        Public Shared Function CreateObjectManager(ByVal system As System800xA) As IDisposableObjectManager
            Return New ObjectManager(system)
        End Function

        Private Class ObjectManager
            Implements IDisposableObjectManager

            Public Sub New(ByVal system As System800xA)
                Context = system
            End Sub

            Public ReadOnly Property AspectObjectsOperations As New AspectObjectsOperations Implements IDisposableObjectManager.AspectObjectsOperations
            Public ReadOnly Property Context As System800xA Implements IDisposableObjectManager.Context

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

End Namespace
