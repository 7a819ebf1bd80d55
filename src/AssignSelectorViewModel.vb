' Exposes the inherited m_DialogResult field as a nullable DialogResult property that the dialog
' part can set.
Imports TORRANOR.Framework.Core

Public Class AssignSelectorViewModel
    Inherits DialogViewModel

    Public Property DialogResult() As Boolean?
        Get
            Return m_DialogResult
        End Get
        Set(value As Boolean?)
            m_DialogResult = value
        End Set
    End Property

End Class
