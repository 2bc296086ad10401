Imports System.Resources
Imports ABB.xA.ProcessGraphics.Types
Imports ABB.xA.ProcessGraphics.Adapter.Implementation

Public Class Special
    ''' <summary>
    ''' Replaces the caller's viewer control with a new one bound to a fresh reference from the
    ''' adapter, and writes both the control and the reference back through the ByRef arguments.
    ''' </summary>
    Public Sub GetGraphicsViewerControl(ByVal systemAccessAdapter As SystemAccessAdapter, ByRef graphicsViewerControl As AfwDynamicGraphics.GraphicsViewerControl, _
                                        ByRef elementReference As IElementInstanceReference, ByVal displayMessage As AfwDynamicGraphics.DisplayMessage)
        Dim reference As Object
        reference = systemAccessAdapter.CreateElementReference()
        If (Not (graphicsViewerControl Is Nothing)) Then
            ' The old control is disposed first because the ByRef assignment below replaces the
            ' caller's variable.
            graphicsViewerControl.Dispose()
        End If
        ' TryCast gives Nothing if the created object is not an IElementInstanceReference, and
        ' that Nothing then goes to Init.
        elementReference = TryCast(reference, IElementInstanceReference)
        graphicsViewerControl = New AfwDynamicGraphics.GraphicsViewerControl(systemAccessAdapter, Nothing, displayMessage)
        graphicsViewerControl.Init(elementReference)
        reference = Nothing
    End Sub

    ''' <summary>
    ''' Works like the other overload, but the cast reference goes to the constructor as the element
    ''' id, and Init is not called.
    ''' </summary>
    Public Sub GetGraphicsViewerControl(ByVal systemAccessAdapter As SystemAccessAdapter, ByRef graphicsViewerControl As AfwDynamicGraphics.GraphicsViewerControl, _
                                        ByRef elementID As IGenericElementId, ByVal displayMessage As AfwDynamicGraphics.DisplayMessage)
        Dim reference As Object
        reference = systemAccessAdapter.CreateElementReference()
        If (Not (graphicsViewerControl Is Nothing)) Then
            graphicsViewerControl.Dispose()
        End If
        ' If the created object is not an IGenericElementId, Nothing reaches both the caller and
        ' the constructor.
        elementID = TryCast(reference, IGenericElementId)
        graphicsViewerControl = New AfwDynamicGraphics.GraphicsViewerControl(systemAccessAdapter, elementID, displayMessage)
        reference = Nothing
    End Sub
End Class
