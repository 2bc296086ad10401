' Stand-in for the host automation system's object model. The system is empty: it holds no
' aspect categories, objects or aspects, and a lookup of one fails as on a real system.
Namespace Afw.Interop.ABBObjectAutomationInterfaces
    Public Class ABBSystems
        Public ReadOnly Property DefaultSystem As New ABBSystem
    End Class

    Public Class ABBSystem
        Public ReadOnly Property AspectCategories As New ABBAspectCategories
    End Class

    Public Class ABBAspectCategories
        Private ReadOnly m_Categories As New Dictionary(Of String, ABBAspectCategory)

        Public ReadOnly Property Item(ByVal name As String) As ABBAspectCategory
            Get
                Return m_Categories(name)
            End Get
        End Property
    End Class

    Public Class ABBAspectCategory
        Public Property Name As String
        Public ReadOnly Property Aspects As New ABBAspects
    End Class

    Public Class ABBAspects
        Private ReadOnly m_Aspects As New List(Of ABBAspect)

        Public Sub IncludeInheritedAspects(ByVal include As Boolean)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Aspects.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ABBAspect
            Get
                Return m_Aspects(index)
            End Get
        End Property
    End Class

    Public Class ABBObject
        Public Property Name As String
        Public Property id As Guid
    End Class

    Public Class ABBAspect
        Public Property Name As String
        Public Property id As Guid
        Public Property [Object] As ABBObject
        Public Property AspectCategory As ABBAspectCategory
        Public Property ModificationTime As Date
    End Class
End Namespace

Namespace ABB.xA.Core
    Public Class System800xA
        Private Shared ReadOnly m_Current As New System800xA

        Public Shared Function GetCurrent() As System800xA
            Return m_Current
        End Function
    End Class
End Namespace

Namespace ABB.xA.Core.AspectObjects
    Public Interface IAspect
        ReadOnly Property Id As Guid
    End Interface

    Public Class AspectRef
        Implements IAspect

        Public Sub New(ByVal objectId As Guid, ByVal aspectId As Guid)
            Me.ObjectId = objectId
            Me.AspectId = aspectId
        End Sub

        Public ReadOnly Property ObjectId As Guid
        Public ReadOnly Property AspectId As Guid Implements IAspect.Id
    End Class

    Public Interface IDisposableObjectManager
        Inherits IDisposable
        ReadOnly Property AspectObjectsOperations As AspectObjectsOperations
        ReadOnly Property Context As System800xA
    End Interface

    Public Class AspectObjectsOperations
        Public Function GetAspect(ByVal objectId As Guid, ByVal aspectId As Guid) As IAspect
            Return New AspectRef(objectId, aspectId)
        End Function
    End Class

    Public Class ObjectManagerFactory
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
