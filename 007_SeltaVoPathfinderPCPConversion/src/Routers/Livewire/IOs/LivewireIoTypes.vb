' Lists the kinds of Livewire I/O. Unknown comes first, so it has the value 0, which is also the
' default an uninitialised variable of this enum holds.
Namespace Routers.Livewire.IOs
    Public Enum LivewireIoTypes
        Unknown
        AudioSource
        AudioDest
        AESSource
        AESDest
        MicSource
        Gpi
        Gpo
        ''' <summary>
        ''' No member has an explicit value, so each number comes from its position. Inserting or
        ''' reordering a member shifts the value of every member after it.
        ''' </summary>
        VMIXFaderIn
        VMIXFaderOut
        VMIXSUBOut
        VMIXMainOut
        VMODEIn
        VMODEOut
        ElementFaderIn
        ElementPgmOut
        ElementAuxOut
        ElementCRMonOut
        ElementCRMonDirecOut
        ElementCRHeadphonesOut
        ElementPreviewOut
        ElementTalkToCROut
        ElementGuestHeadphonesOut
        ElementStudioMonitorOut
        ElementTalentHeadphonesOut
        ElementTalkbackOut
        ElementReturnIn
        ElementCRMonIn
        ElementCRHeadphonesIn
        ElementStudioMonitorIn
        ElementSourcePreviewIn
        ElementExternalPreviewIn
        IportEncoderMpeg
        IportDecoderMpeg
        IportEncoderLw
        IportDecoderLw
        XNodeAudio
    End Enum
End Namespace
