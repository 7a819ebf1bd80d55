''' <summary>
''' Stand-in for the host program's framework (TORRANOR.Framework.Core), written for this module
''' from its callers: the running application space with its commands and security provider.
''' </summary>
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Prism.Events
Imports TORTERIO.Security
Imports TORTERIO.XMLStructure
Imports Unity

Namespace TORRANOR.Framework.Core

    Public Class ApplicationSpace

        Private ReadOnly m_Commands As New Dictionary(Of String, UICommand)
        Private ReadOnly m_EventAggregator As IEventAggregator

        ''' <summary>
        ''' The application space the host runs; view models created without one use it.
        ''' </summary>
        Public Shared Property Current As ApplicationSpace

        Public Property InfrastructureContainer As IUnityContainer
        Public ReadOnly Property SecurityProvider As New SecurityProvider
        Public ReadOnly Property RootGroups As New Dictionary(Of Guid, ObjectTypeGroup)
        Public ReadOnly Property ObjectTypes As New Dictionary(Of Guid, ObjectType)

        Public Sub New(eventAggregator As IEventAggregator)
            m_EventAggregator = eventAggregator
            Current = Me
        End Sub

        ''' <summary>
        ''' Returns the command registered under the name, or Nothing.
        ''' </summary>
        Public Function GetCommand(name As String) As UICommand
            Dim command As UICommand = Nothing
            m_Commands.TryGetValue(name, command)
            Return command
        End Function

        ''' <summary>
        ''' Registers a command once under its name; a second call returns the first command.
        ''' The host also stores it in its command table, which this stand-in has not.
        ''' </summary>
        Public Function InsertAndRegisterCommand(ds As TORTERIODataSource, name As String, text As String, description As String) As UICommand
            Dim command As UICommand = GetCommand(name)
            If command Is Nothing Then
                command = New UICommand(Guid.NewGuid(), name, text, m_EventAggregator)
                m_Commands.Add(name, command)
            End If
            Return command
        End Function

        Public Function CanCommandExecute(commandId As Guid, param As Object) As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' A host command: executing it runs the registered commands and then publishes
    ''' CommandExecutedEvent with the command and its parameter.
    ''' </summary>
    Public Class UICommand
        Inherits CompositeCommand

        Private ReadOnly m_EventAggregator As IEventAggregator

        Public ReadOnly Property Id As Guid
        Public ReadOnly Property Name As String
        Public ReadOnly Property Text As String

        Public Sub New(id As Guid, name As String, text As String, eventAggregator As IEventAggregator)
            Me.Id = id
            Me.Name = name
            Me.Text = text
            m_EventAggregator = eventAggregator
        End Sub

        Public Overrides Sub Execute(parameter As Object)
            MyBase.Execute(parameter)
            m_EventAggregator.GetEvent(Of Events.CommandExecutedEvent)().Publish(New Events.CommandExecutedEventArgs(Me, parameter))
        End Sub

    End Class

    ''' <summary>
    ''' The signed-in user's security properties. Sign-in is not part of this stand-in: the user
    ''' has ID 0 and an empty UID.
    ''' </summary>
    Public Class SecurityProvider
        Public ReadOnly Property UID As Guid
        Public ReadOnly Property RKVSecurityProperty As New SecurityProperty
        Public ReadOnly Property ELDATIASecurityProperty As New SecurityProperty
    End Class

    ''' <summary>
    ''' The framework as a plug-in of the vendor's platform, which hands it its security provider.
    ''' </summary>
    Public NotInheritable Class TORTERIOPlugIn
        Public Shared ReadOnly Property DRARALIOSecurityProvider As New SecurityProperty
    End Class

End Namespace
