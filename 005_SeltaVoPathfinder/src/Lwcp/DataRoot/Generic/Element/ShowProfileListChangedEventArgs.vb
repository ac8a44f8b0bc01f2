' Event data that carries one ShowProfile in a plain get/set property with no locking, unlike the
' lock-guarded properties on ShowProfile itself.
Namespace Lwcp.DataRoot.Generic.Element


    Public Class ShowProfileListChangedEventArgs
        Inherits EventArgs

#Region "Accessor Properties"

        ' the profile object
        Private _Profile As ShowProfile
        Public Property Profile() As ShowProfile
            Get
                Return _Profile
            End Get
            Set(ByVal Value As ShowProfile)
                _Profile = Value
            End Set
        End Property


#End Region

#Region "New"

        ''' <summary>
        ''' Leaves Profile as Nothing, so handlers must check for null before using it.
        ''' </summary>
        Public Sub New()
            Profile = Nothing
        End Sub

        Public Sub New(ByVal profile As ShowProfile)
            ' Me is needed because VB names are case-insensitive, so a bare profile would mean the
            ' parameter.
            Me.Profile = profile
        End Sub

#End Region
    End Class

End Namespace
