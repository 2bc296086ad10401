' Stand-in for the host automation system's process graphics API. It holds no graphics: an
' element read from storage is empty, and the adapter only hands out element references.
Imports ABB.xA.Core
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.Types

Namespace ABB.xA.ProcessGraphics.Types
    Public Interface IElementInstanceReference
    End Interface

    Public Interface IGenericElementId
    End Interface
End Namespace

Namespace ABB.xA.ProcessGraphics.SystemAccess
    Public Enum OperationalMode
        Operation
    End Enum
End Namespace

Namespace ABB.xA.ProcessGraphics.Adapter.Implementation
    Public Class SystemAccessAdapter
        Implements IDisposable

        Public Sub New(ByVal context As System800xA, ByVal aspectId As Guid, ByVal mode As SystemAccess.OperationalMode, ByVal options As Object)
        End Sub

        Public Function CreateElementReference() As Object
            Return New ElementReference()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Class ElementReference
            Implements IElementInstanceReference, IGenericElementId
        End Class
    End Class
End Namespace

Namespace ABB.xA.ProcessGraphics.Design
    Public Class Expression
        Public Property Text As String = ""

        Public Function GetPresentation(ByVal a As Boolean, ByVal b As Boolean, ByVal c As Boolean, ByVal d As Boolean) As String
            Return Text
        End Function
    End Class

    Public Class ExpressionVariable
        Public Property Name As String
        Public Property Expression As New Expression
    End Class

    Public Class Element
        Public Property Width As Double
        Public Property Height As Double
        Public Property PresentationMode As Integer
        Public Property ObjectAware As Boolean
        Public Property NumberOfViews As Integer = 1
        Public Property CurrentView As Integer
        Public ReadOnly Property ExpressionVariables As New List(Of ExpressionVariable)
        Public ReadOnly Property GraphicItems As New List(Of Object)

        Public Function GetCustomViewSelection() As Expression
            Return New Expression()
        End Function
    End Class

    Public Class ElementStorage
        Implements IDisposable

        Public Sub New(ByVal objectManager As IDisposableObjectManager)
        End Sub

        Public Function GetElement(ByVal aspect As IAspect) As Element
            Return New Element()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace ABB.xA.ProcessGraphics.GDLSupport
    Public Class DynamicProperty
        Public Property Name As String
        Public Property Value As New Design.Expression
    End Class

    Public Class DynamicPropertiesItem
        Public Property Name As String
        Public Property TypeName As String
        Public ReadOnly Property Properties As New List(Of DynamicProperty)
    End Class
End Namespace
