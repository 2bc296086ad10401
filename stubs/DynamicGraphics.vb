' Stand-in for the host automation system's graphics viewer. The renderer is not rebuilt: the
' viewer is a plain WPF control that draws nothing.
Imports System.Windows
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports ABB.xA.ProcessGraphics.Types

Namespace AfwDynamicGraphics
    Public Enum DisplayMessageType
        Information
    End Enum

    Public Delegate Sub DisplayMessage(ByVal dmType As DisplayMessageType, ByVal url As String, ByVal message As String, ByVal isUrl As Boolean, ByVal isHtml As Boolean)

    Public Interface IViewPanelHost
        Function DewHost() As Window
        Sub OnZoomFactorChanged(ByVal zoomFactor As Single)
        Function IsActiveForm() As Boolean
        Function IsIconic() As Boolean
        Function IsVisible() As Boolean
    End Interface

    Public Class Context
    End Class

    Public Class GraphicsViewerControl
        Inherits Controls.Control
        Implements IDisposable

        Public Sub New(ByVal adapter As SystemAccessAdapter, ByVal elementId As IGenericElementId, ByVal displayMessage As DisplayMessage)
        End Sub

        Public ReadOnly Property Context As New Context

        Public Sub Init(ByVal elementReference As IElementInstanceReference)
        End Sub

        Public Sub ActionTopOfTabs()
        End Sub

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
