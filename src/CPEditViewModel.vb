Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.Domain.CPS
Imports TORTERIO.XMLStructure
Imports TORRANOR.Framework.Core.ModuleLayers.CPS
Imports TORRANOR.[Module].Verkabelung

''' <summary>
''' Edit model that cascades Parent to Interfaces, and SelectedInterface to Connectionpoints.
''' </summary>
Public Class CPEditViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private m_ds As TORTERIODataSource
    Private m_AppSpace As ApplicationSpace
    ''' <summary>
    ''' Only the SelectedInterface setter fills this, and it always replaces the whole list rather
    ''' than changing it in place.
    ''' </summary>
    Private m_Connectionpoints As List(Of PIDXEntry)

    ''' <summary>
    ''' Holds the DefaultView of the interface query that the Parent setter runs.
    ''' </summary>
    Private m_Interfaces As DataView
    Private m_SelectedInterface As DataRowView
    Private m_Parent As DataRowView

    Public Property Connectionpoints As List(Of PIDXEntry)
        Get
            Return m_Connectionpoints
        End Get
        Set(ByVal value As List(Of PIDXEntry))
            m_Connectionpoints = value
            OnPropertyChanged("Connectionpoints")
        End Set
    End Property

    Public Property Interfaces As DataView
        Get
            Return m_Interfaces
        End Get
        Set(ByVal value As DataView)
            m_Interfaces = value
            OnPropertyChanged("Interfaces")
        End Set
    End Property

    Public Property SelectedInterface As DataRowView
        Get
            Return m_SelectedInterface
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedInterface = value
            ' Nothing leaves the previous Connectionpoints list in place.
            If m_SelectedInterface IsNot Nothing Then
                ' A new list is built and then set through the property, so listeners get one
                ' change notification with the finished list.
                Dim Liste As List(Of PIDXEntry) = New List(Of PIDXEntry)
                ' Each instance row of the selected interface, found by its UID, names its element
                ' through CP_UID.
                For Each drv As DataRow In DBLayerCPS.SelectCPInstances(m_ds, m_SelectedInterface("UID")).Rows
                    Dim ConnectionPoint As PIDXEntry = TORRANOR.Framework.Core.DataElements.SelectElement(m_ds, drv("CP_UID").ToString, "")
                    ' Instance rows whose element cannot be found are skipped, so the list can
                    ' be shorter than the row count.
                    If ConnectionPoint IsNot Nothing Then
                        Liste.Add(ConnectionPoint)
                    End If
                Next
                Connectionpoints = Liste
            End If
        End Set
    End Property

    Public Property Parent As DataRowView
        Get
            Return m_Parent
        End Get
        Set(ByVal value As DataRowView)
            ' Interfaces is replaced and notified before "Parent" is raised, so handlers of Parent
            ' already see the new interfaces.
            m_Parent = value
            ' Nothing leaves Interfaces unchanged. Interfaces are looked up by the parent's
            ' HID.
            If m_Parent IsNot Nothing Then
                ' A new parent does not clear SelectedInterface or Connectionpoints, so they keep
                ' the old parent's values until another interface is selected.
                Interfaces = DBLayerCPS.SelectInterfaceInstances(m_ds, m_Parent("HID")).DefaultView
            End If
            OnPropertyChanged("Parent")
        End Set
    End Property

    ''' <summary>
    ''' The Parent and SelectedInterface setters query through the data source passed here, so it
    ''' must be given before they receive a value.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource, appSpace As ApplicationSpace)
        m_ds = ds
        m_AppSpace = appSpace
    End Sub

    ' INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name must match the property name exactly, because bindings compare the strings.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
    End Sub
End Class
