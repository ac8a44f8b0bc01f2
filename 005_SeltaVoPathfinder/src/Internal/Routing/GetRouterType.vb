Imports SeltaVo.Pathfinder.Local.Data

Namespace Internal.Routing
    Public Module GetRouterType
        ''' <summary>
        ''' Maps a numeric router number to RouterTypes. Any number not listed, such as 5, 6 or 14
        ''' to 997, gives Unknown, the same as 99999.
        ''' </summary>
        Public Function GetRouterTypeFromInteger(router As Integer) As RouterTypes

            ' Each Case compares the Integer argument with an enum member's underlying number and
            ' returns that same member, so a recognised number comes back unchanged as a
            ' RouterTypes value; the function acts as a filter, not a translation. A member added
            ' to RouterTypes without its own Case here will map to Unknown.
            Select Case router
                ' Select Case takes the first Case that matches, so if two members ever shared a
                ' number, their order here would decide which one is returned.
                Case RouterTypes.AxiaAudio
                    Return RouterTypes.AxiaAudio
                Case RouterTypes.AxiaGPIO
                    Return RouterTypes.AxiaGPIO
                Case RouterTypes.AxiaMpeg
                    Return RouterTypes.AxiaMpeg
                Case RouterTypes.VideoQuipDS1224
                    Return RouterTypes.VideoQuipDS1224
                Case RouterTypes.ZSystems64
                    Return RouterTypes.ZSystems64
                Case RouterTypes.ZSystems128
                    Return RouterTypes.ZSystems128
                Case RouterTypes.Sigma
                    Return RouterTypes.Sigma
                Case RouterTypes.NTI
                    Return RouterTypes.NTI
                Case RouterTypes.SAPort
                    Return RouterTypes.SAPort
                Case RouterTypes.XIAudio
                    Return RouterTypes.XIAudio
                Case RouterTypes.PFRemote
                    Return RouterTypes.PFRemote
                Case RouterTypes.PFRemoteGPIOPort
                    Return RouterTypes.PFRemoteGPIOPort
                Case RouterTypes.PFRemoteGPIOPin
                    Return RouterTypes.PFRemoteGPIOPin
                Case RouterTypes.Evertz
                    Return RouterTypes.Evertz
                Case RouterTypes.Gateway
                    Return RouterTypes.Gateway
                Case RouterTypes.Virtual
                    Return RouterTypes.Virtual
                ' Gives the same result as Case Else and only makes the Unknown mapping explicit.
                Case RouterTypes.Unknown
                    Return RouterTypes.Unknown
                ' Any other Integer, including negatives, falls here and yields Unknown rather
                ' than throwing.
                Case Else
                    Return RouterTypes.Unknown

            End Select
        End Function
    End Module
End Namespace
