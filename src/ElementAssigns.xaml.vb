Imports ISH.Wpf
Imports CT = ISH.Wpf.Core.CommandTarget
Imports Microsoft.Practices.Prism.Events
Imports Unity
Imports TORRANOR.Framework.Core
Imports TORTERIO.XMLStructure
Imports TORTERIO.PlugInLib

''' <summary>
''' A control to select system elements contained in a location.
''' </summary>
Partial Public Class ElementAssigns

    Private m_ViewModel As ElementAssignsViewModel

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    ''' <param name="container"></param>
    ''' <param name="eventaggregator"></param>
    ''' <param name="ds"></param>
    ''' <param name="pm"></param>
    Public Sub New(ByVal Container As IUnityContainer, ByVal eventaggregator As IEventAggregator, ByVal ds As TORTERIODataSource, ByVal pm As PlugInManager)
        InitializeComponent()
        ' Resolving through the container lets Unity supply the view model's own dependencies.
        ' As the DataContext it becomes the binding source for the expander and the list
        ' inside it.
        m_ViewModel = Container.Resolve(Of ElementAssignsViewModel)()
        DataContext = m_ViewModel
    End Sub

End Class
