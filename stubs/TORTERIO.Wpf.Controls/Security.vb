''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Namespace TORTERIO.Security

    Public Class SecurityUser

        Public Property ID As Integer

    End Class

    ''' <summary>Sign-in service stand-in: no sign-in happens, the current user has ID 0.</summary>
    Public Class SecurityProperty

        Public Property CurrentUser As SecurityUser = New SecurityUser()

        Public ReadOnly Property ProviderInstance As SecurityProperty
            Get
                Return Me
            End Get
        End Property

    End Class

End Namespace
