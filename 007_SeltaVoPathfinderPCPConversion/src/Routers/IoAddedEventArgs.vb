Option Strict On
Option Explicit On
Option Infer Off


Namespace Routers
''' <summary>
''' Carries the source or destination just added to a router. NewIo is Nothing when the
''' parameterless constructor is used.
''' </summary>
Public Class IoAddedEventArgs
    Inherits EventArgs
#Region "Routing Device"

    Public Property NewIo As IIO
#End Region

#Region "Constructors and New"

    ''' <summary>
    ''' Constructor for IoAddedEventArgs
    ''' </summary>
    Public Sub New()
        Me.NewIo = Nothing
        Exit Sub
    End Sub

    ''' <summary>
    ''' Constructor for IoAddedEventArgs
    ''' </summary>
    ''' <param name="newIo">New Source or Destination being added to a router.</param>
    Public Sub New(ByVal newIo As IIO)
        Me.NewIo = newIo

        Exit Sub
    End Sub

#End Region

End Class
End Namespace
