''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the events the host publishes and their arguments.
''' </summary>
Imports ISH.XMLStructure.XMLDocument
Imports Microsoft.Practices.Prism.Events

Namespace TORRANOR.Framework.Core.Events

    Public Class CommandExecutedEvent
        Inherits CompositePresentationEvent(Of CommandExecutedEventArgs)
    End Class

    Public Class CommandExecutedEventArgs
        Public Sub New(command As UICommand, param As Object)
            Me.Command = command
            Me.Param = param
        End Sub

        Public ReadOnly Property Command As UICommand
        Public ReadOnly Property Param As Object
    End Class

    Public Class CanCommandExecuteEvent
        Inherits CompositePresentationEvent(Of CanCommandExecuteEventsArgs)
    End Class

    Public Class CanCommandExecuteEventsArgs
    End Class

    Public Class SuccessorCreatedEvent
        Inherits CompositePresentationEvent(Of SuccessorCreatedEventArgs)
    End Class

    Public Class SuccessorCreatedEventArgs
        Public Sub New(sourceHID As String, newHID As String)
            Me.SourceHID = sourceHID
            Me.NewHID = newHID
        End Sub

        Public ReadOnly Property SourceHID As String
        Public ReadOnly Property NewHID As String
    End Class

    Public Class ObjectListUpgradeDataEvent
        Inherits CompositePresentationEvent(Of ObjectListUpgradeDataEventArgs)
    End Class

    Public Class ObjectListUpgradeDataEventArgs
        Public Sub New(table As DataTable)
            Me.Table = table
        End Sub

        Public ReadOnly Property Table As DataTable
    End Class

    Public Class XmlDocChangedEvent
        Inherits CompositePresentationEvent(Of XmlDocChangedEventArgs)
    End Class

    Public Class XmlDocChangedEventArgs
        Public Sub New(xmlDoc As XMLDoc)
            Me.XmlDoc = xmlDoc
        End Sub

        Public ReadOnly Property XmlDoc As XMLDoc
    End Class

End Namespace
