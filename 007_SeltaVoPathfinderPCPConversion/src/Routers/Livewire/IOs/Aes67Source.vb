' Describes an AES67 audio source whose device name can be recovered from its description when
' none was stored.
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs
    <SapObject>
    Public Class Aes67Source
        Inherits LivewireAudioSource

#Region "Constructors"

        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            MyBase.New(id, name)
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String)
            MyBase.New(id, name, description)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' When no device name is stored, the getter returns the text after the first " ON " in
        ''' Description. For example, "Mic 1 ON Studio A" gives "Studio A", while "Mic 1 ON " splits
        ''' into one non-empty part and the stored empty value is returned. The derived name is
        ''' never written back.
        ''' </summary>
        Public Overrides Property DeviceName() As String
            Get
                Dim value As String = MyBase.DeviceName

                If String.IsNullOrEmpty(value) Then
                    Dim desc As String = Me.Description

                    If desc.Contains(" ON ") Then
                        Dim parts() = desc.Split(New String() {" ON "}, 2, StringSplitOptions.RemoveEmptyEntries)

                        If parts.Length = 2 Then
                            value = parts(1)

                        End If

                    End If

                End If

                Return value

            End Get
            Set(value As String)
                MyBase.DeviceName = value

            End Set
        End Property

#End Region

    End Class

End Namespace
