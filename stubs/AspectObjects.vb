' Stand-in for the automation system's object automation interfaces: a plain in-memory
' system that starts empty. It is replaced by the real assemblies on a station.
Imports System.Runtime.InteropServices

Namespace Afw.Interop.ABBObjectAutomationInterfaces

    <ComVisible(True), Guid("7B6FD335-A9A1-11D2-88EB-00A024DEA171")>
    Public Class ABBSystems
        Public ReadOnly Property DefaultSystem As ABBSystem
            Get
                Return ABBSystem.Current
            End Get
        End Property
    End Class

    Public Class ABBSystem
        Friend Shared ReadOnly Current As New ABBSystem
        Public ReadOnly Property AspectCategories As New ABBAspectCategories

        Friend Function FindAspect(ByVal objectId As Guid, ByVal aspectId As Guid) As ABBAspect
            For Each category In AspectCategories.ByName.Values
                For Each aspect In category.All
                    If aspect.Object.id = objectId And aspect.id = aspectId Then Return aspect
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Class ABBAspectCategories
        Friend ReadOnly ByName As New Dictionary(Of String, ABBAspectCategory)

        Default Public ReadOnly Property Item(ByVal name As String) As ABBAspectCategory
            Get
                Return ByName(name)
            End Get
        End Property

        Public Function Add(ByVal name As String) As ABBAspectCategory
            Dim category As New ABBAspectCategory With {.Name = name}
            ByName.Add(name, category)
            Return category
        End Function
    End Class

    Public Class ABBAspectCategory
        Friend ReadOnly All As New List(Of ABBAspect)
        Public Property Name As String

        ''' <summary>A new view of the category's aspects, without inherited ones until asked.</summary>
        Public ReadOnly Property Aspects As ABBAspects
            Get
                Return New ABBAspects(All)
            End Get
        End Property

        Public Function AddAspect(ByVal owner As ABBObject, ByVal name As String, ByVal display As Object, ByVal inherited As Boolean) As ABBAspect
            Dim aspect As New ABBAspect With {.Object = owner, .AspectCategory = Me, .Name = name, .Element = display, .Inherited = inherited}
            All.Add(aspect)
            Return aspect
        End Function
    End Class

    Public Class ABBAspects
        Private ReadOnly all As List(Of ABBAspect)
        Private visible As List(Of ABBAspect)

        Friend Sub New(ByVal aspects As List(Of ABBAspect))
            all = aspects
            IncludeInheritedAspects(False)
        End Sub

        Public Sub IncludeInheritedAspects(ByVal include As Boolean)
            visible = all.FindAll(Function(a) include Or Not a.Inherited)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return visible.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ABBAspect
            Get
                Return visible(index)
            End Get
        End Property
    End Class

    Public Class ABBAspect
        Implements ABB.xA.Core.AspectObjects.IAspect
        Public ReadOnly Property id As Guid = Guid.NewGuid() Implements ABB.xA.Core.AspectObjects.IAspect.Id
        Public Property [Object] As ABBObject
        Public Property AspectCategory As ABBAspectCategory
        Public Property Name As String
        Public Property ModificationTime As Date = Date.Now
        Public Property Inherited As Boolean
        ''' <summary>The display (a Design.Element) that this aspect holds.</summary>
        Public Property Element As Object
    End Class

    Public Interface IABBObject
        ReadOnly Property id As Guid
        Function Name(Optional ByVal unused As Object = Nothing) As String
    End Interface

    Public Class ABBObject
        Implements IABBObject
        Private ReadOnly objectName As String

        Public Sub New(ByVal name As String)
            objectName = name
        End Sub

        Public ReadOnly Property id As Guid = Guid.NewGuid() Implements IABBObject.id

        Public Function Name(Optional ByVal unused As Object = Nothing) As String Implements IABBObject.Name
            Return objectName
        End Function
    End Class

End Namespace
