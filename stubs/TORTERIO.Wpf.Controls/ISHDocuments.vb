''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports ISH.ISHGeometrics

Namespace ISH.ISH2DEngine.ISHDocuments

    ''' <summary>A drawing of the vendor's drawing engine; here nothing renders it.</summary>
    Public Class ISHGDocument

        Public Enum OverlayDrawModeEnum
            Normal
            Selection
        End Enum

        Private ReadOnly m_GraphObjects As New ArrayList()
        Private ReadOnly m_ExternalDrawObjectsHandlers As New Dictionary(Of String, ExternalDrawObjectsEventHandler)

        Public ReadOnly Property GraphObjects As ArrayList
            Get
                Return m_GraphObjects
            End Get
        End Property

        ''' <summary>Stores handler under key; Nothing removes the handler stored under key.</summary>
        Public Sub SetExternalDrawObjectsDelegate(key As String, handler As ExternalDrawObjectsEventHandler, priority As Integer)
            If handler Is Nothing Then
                m_ExternalDrawObjectsHandlers.Remove(key)
            Else
                m_ExternalDrawObjectsHandlers(key) = handler
            End If
        End Sub

        ''' <summary>Document to drawing coordinates: Y grows upwards in the document and downwards on screen.</summary>
        Public Function TransformPoints(points As ISHPoint()) As System.Drawing.PointF()
            Return Array.ConvertAll(points, Function(p) New System.Drawing.PointF(CSng(p.X), CSng(-p.Y)))
        End Function

    End Class

    Public Class ExternalDrawObjectsEventArgs
        Inherits EventArgs

        Private ReadOnly m_Graphics As System.Drawing.Graphics
        Private ReadOnly m_OverlayDrawMode As ISHGDocument.OverlayDrawModeEnum

        Public Sub New(graphics As System.Drawing.Graphics, mode As ISHGDocument.OverlayDrawModeEnum)
            m_Graphics = graphics
            m_OverlayDrawMode = mode
        End Sub

        Public ReadOnly Property Graphics As System.Drawing.Graphics
            Get
                Return m_Graphics
            End Get
        End Property

        Public ReadOnly Property OverlayDrawMode As ISHGDocument.OverlayDrawModeEnum
            Get
                Return m_OverlayDrawMode
            End Get
        End Property

    End Class

    Public Delegate Sub ExternalDrawObjectsEventHandler(sender As Object, e As ExternalDrawObjectsEventArgs)

End Namespace
