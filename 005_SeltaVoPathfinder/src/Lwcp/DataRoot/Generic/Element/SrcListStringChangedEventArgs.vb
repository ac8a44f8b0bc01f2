' Event data that pairs a FaCH object with a source list string, both given to the only
' constructor and exposed as unlocked read/write properties.
Namespace Lwcp.DataRoot.Generic.Element

    Public Class SrcListStringChangedEventArgs
        Inherits EventArgs

#Region "Accessor Properties"

        ' the fach object
        Private _FachObject As FaCH
        Public Property FachObject() As FaCH
            Get
                Return _FachObject
            End Get
            Set(ByVal Value As FaCH)
                _FachObject = Value
            End Set
        End Property

        ' the source list string
        Private _SrcListString As String
        ''' <summary>
        ''' The string is stored exactly as given; nothing here unencapsulates or parses it.
        ''' </summary>
        Public Property SrcListString() As String
            Get
                Return _SrcListString
            End Get
            Set(ByVal Value As String)
                _SrcListString = Value
            End Set
        End Property


#End Region

#Region "New"


        ''' <summary>
        ''' With no parameterless constructor, every instance starts with both values, though either
        ''' may be Nothing; Me marks the properties, since the parameters share their names
        ''' case-insensitively.
        ''' </summary>
        Public Sub New(ByVal fachObject As FaCH, ByVal srcListString As String)

            ' set the fach object
            Me.FachObject = fachObject


            ' set the source list string
            Me.SrcListString = srcListString

        End Sub

#End Region
    End Class

End Namespace
