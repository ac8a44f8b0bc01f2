Imports SeltaVo.Pathfinder.Local.Data

Namespace Internal.Routing
    Public Module GetRouterType
        ''' <summary>
        ''' Maps a numeric router number to RouterTypes. Any number not listed, such as 5, 6 or 14
        ''' to 997, gives Unknown, the same as 99999.
        ''' </summary>
        Public Function GetRouterTypeFromInteger(router As Integer) As RouterTypes

            Select Case router
                Case 10010
                    Return RouterTypes.AxiaAudio
                Case 10011
                    Return RouterTypes.AxiaGPIO
                Case 10012
                    Return RouterTypes.AxiaMpeg
                Case 1
                    Return RouterTypes.VideoQuipDS1224
                Case 2
                    Return RouterTypes.ZSystems64
                Case 3
                    Return RouterTypes.ZSystems128
                Case 4
                    Return RouterTypes.Sigma
                Case 7
                    Return RouterTypes.NTI
                Case 8
                    Return RouterTypes.SAPort
                Case 9
                    Return RouterTypes.XIAudio
                Case 10
                    Return RouterTypes.PFRemote
                Case 11
                    Return RouterTypes.PFRemoteGPIOPort
                Case 12
                    Return RouterTypes.PFRemoteGPIOPin
                Case 13
                    Return RouterTypes.Evertz
                Case 998
                    Return RouterTypes.Gateway
                Case 999
                    Return RouterTypes.Virtual
                Case 99999
                    Return RouterTypes.Unknown
                Case Else
                    Return RouterTypes.Unknown

            End Select
        End Function
    End Module
End Namespace
