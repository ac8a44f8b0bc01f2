' Defines SsaMessage as a subclass of CMessage2.CMessage2 that adds nothing of its own except a
' nested MessageTypes class holding the item tags. Four-byte array tags come first, then two
' one-byte values, then a run of four-character string tags. Every tag sits in a shared field
' behind a public read-write property. Each value is therefore process-wide, and any assignment
' changes it for all messages and for SsaMessageItem. SsaMessageItem reads CMSG_MSGI, CMSG_REFI,
' CMSG_CLS and CMSG_AUX when it builds items.
Imports SeltaVo.Pathfinder.Net.Rudp
Namespace Ssam
''' <summary>
''' Declares no instance members; everything this file adds sits in the nested MessageTypes class.
''' </summary>
Public Class SsaMessage
    Inherits CMessage2.CMessage2

    ''' <summary>
    ''' All members are shared and read through the class name. Each property is a plain getter and
    ''' setter over its backing field with no checks, so Nothing, arrays of another length or
    ''' duplicate values are stored as given.
    ''' </summary>
    Public Class MessageTypes
        ''' <summary>
        ''' The four array tags differ only in their last byte (FF, FE, FD, FC), which keeps them
        ''' apart. A setter that gives two of them equal contents would make those two items
        ''' indistinguishable.
        ''' </summary>
        Shared _CMSG_MID() As Byte = {&HFF, &HFF, &HFF, &HFF}
        Public Shared Property CMSG_MID() As Byte()
            Get
                ' Returns the stored array itself, not a copy, so a caller that writes into its
                ' elements changes the tag for every later reader.
                Return _CMSG_MID
            End Get
            Set(Value As Byte())
                ' Replaces the reference only. CMSG_MSGI keeps the array captured when the type
                ' was initialised, so after this assignment the two properties no longer return
                ' the same tag.
                _CMSG_MID = Value
            End Set
        End Property
        ''' <summary>
        ''' Declared before _CMSG_REFI, whose initializer reads it. Shared field initializers run in
        ''' declaration order, so moving this field below that one would leave CMSG_REFI as Nothing.
        ''' </summary>
        Shared _CMSG_RID() As Byte = {&HFF, &HFF, &HFF, &HFE}
        Public Shared Property CMSG_RID() As Byte()
            Get
                Return _CMSG_RID
            End Get
            Set(Value As Byte())
                ' As with CMSG_MID, reassigning here does not update CMSG_REFI.
                _CMSG_RID = Value
            End Set
        End Property
        ''' <summary>
        ''' SsaMessageItem.GetMessageClass pairs this tag with a single byte rather than eight.
        ''' </summary>
        Shared _CMSG_CLS() As Byte = {&HFF, &HFF, &HFF, &HFD}
        Public Shared Property CMSG_CLS() As Byte()
            Get
                Return _CMSG_CLS
            End Get
            Set(Value As Byte())
                _CMSG_CLS = Value
            End Set
        End Property
        ''' <summary>
        ''' SsaMessageItem.GetAuxiliaryData pairs this tag with an eight-byte value.
        ''' </summary>
        Shared _CMSG_AUX() As Byte = {&HFF, &HFF, &HFF, &HFC}
        Public Shared Property CMSG_AUX() As Byte()
            Get
                Return _CMSG_AUX
            End Get
            Set(Value As Byte())
                _CMSG_AUX = Value
            End Set
        End Property
        ''' <summary>
        ''' The values 1 and 2 equal SsaMessageItem.MessageClassValue.Command and Response. The enum
        ''' is fixed at compile time, so changing these properties does not change what
        ''' GetMessageClass writes.
        ''' </summary>
        Shared _CMSG_CLS_REQUEST As Byte = 1
        Public Shared Property CMSG_CLS_REQUEST() As Byte
            Get
                Return _CMSG_CLS_REQUEST
            End Get
            Set(Value As Byte)
                _CMSG_CLS_REQUEST = Value
            End Set
        End Property
        ''' <summary>
        ''' Must differ from CMSG_CLS_REQUEST for the two classes to be told apart, but nothing here
        ''' enforces that.
        ''' </summary>
        Shared _CMSG_CLS_RESPONSE As Byte = 2
        Public Shared Property CMSG_CLS_RESPONSE() As Byte
            Get
                Return _CMSG_CLS_RESPONSE
            End Get
            Set(Value As Byte)
                _CMSG_CLS_RESPONSE = Value
            End Set
        End Property
        ''' <summary>
        ''' The string tags are four characters each, but the setters do not check length, so a
        ''' longer or shorter value is stored unchanged. Strings are immutable, so unlike the array
        ''' tags they cannot be altered through the getter; only the setter changes them.
        ''' </summary>
        Shared _CMSG_WRNI As String = "WRNI"
        Public Shared Property CMSG_WRNI() As String
            Get
                Return _CMSG_WRNI
            End Get
            Set(Value As String)
                _CMSG_WRNI = Value
            End Set
        End Property
        Shared _CMSG_WRIN As String = "WRIN"
        Public Shared Property CMSG_WRIN() As String
            Get
                Return _CMSG_WRIN
            End Get
            Set(Value As String)
                _CMSG_WRIN = Value
            End Set
        End Property
        Shared _CMSG_READ As String = "READ"
        Public Shared Property CMSG_READ() As String
            Get
                Return _CMSG_READ
            End Get
            Set(Value As String)
                _CMSG_READ = Value
            End Set
        End Property
        Shared _CMSG_INDI As String = "INDI"
        Public Shared Property CMSG_INDI() As String
            Get
                Return _CMSG_INDI
            End Get
            Set(Value As String)
                _CMSG_INDI = Value
            End Set
        End Property
        Shared _CMSG_STAT As String = "STAT"
        Public Shared Property CMSG_STAT() As String
            Get
                Return _CMSG_STAT
            End Get
            Set(Value As String)
                _CMSG_STAT = Value
            End Set
        End Property
        Shared _CMSG_NEST As String = "NEST"
        Public Shared Property CMSG_NEST() As String
            Get
                Return _CMSG_NEST
            End Get
            Set(Value As String)
                _CMSG_NEST = Value
            End Set
        End Property
        ''' <summary>
        ''' Initialised from CMSG_RID, so at start-up both properties return the same array object.
        ''' Writing into an element through either one is seen through both, while assigning either
        ''' property breaks the link.
        ''' </summary>
        Shared _CMSG_REFI() As Byte = CMSG_RID
        Public Shared Property CMSG_REFI() As Byte()
            Get
                Return _CMSG_REFI
            End Get
            Set(Value As Byte())
                _CMSG_REFI = Value
            End Set
        End Property
        ''' <summary>
        ''' Shares its array with CMSG_MID in the same way. SsaMessageItem.GetMessageIdentifer reads
        ''' this property, not CMSG_MID.
        ''' </summary>
        Shared _CMSG_MSGI() As Byte = CMSG_MID
        Public Shared Property CMSG_MSGI() As Byte()
            Get
                Return _CMSG_MSGI
            End Get
            Set(Value As Byte())
                _CMSG_MSGI = Value
            End Set
        End Property
        Shared _CMSG_TERM As String = "TERM"
        Public Shared Property CMSG_TERM() As String
            Get
                Return _CMSG_TERM
            End Get
            Set(Value As String)
                _CMSG_TERM = Value
            End Set
        End Property
        Shared _CMSG_HWID As String = "HWID"
        Public Shared Property CMSG_HWID() As String
            Get
                Return _CMSG_HWID
            End Get
            Set(Value As String)
                _CMSG_HWID = Value
            End Set
        End Property
        Shared _CMSG_PVER As String = "PVER"
        Public Shared Property CMSG_PVER() As String
            Get
                Return _CMSG_PVER
            End Get
            Set(Value As String)
                _CMSG_PVER = Value
            End Set
        End Property
        Shared _CMSG_ADVT As String = "ADVT"
        Public Shared Property CMSG_ADVT() As String
            Get
                Return _CMSG_ADVT
            End Get
            Set(Value As String)
                _CMSG_ADVT = Value
            End Set
        End Property
        Shared _CMSG_PSID As String = "PSID"
        Public Shared Property CMSG_PSID() As String
            Get
                Return _CMSG_PSID
            End Get
            Set(Value As String)
                _CMSG_PSID = Value
            End Set
        End Property
        Shared _CMSG_BUSY As String = "BUSY"
        Public Shared Property CMSG_BUSY() As String
            Get
                Return _CMSG_BUSY
            End Get
            Set(Value As String)
                _CMSG_BUSY = Value
            End Set
        End Property
        Shared _CMSG_ADVV As String = "ADVV"
        Public Shared Property CMSG_ADVV() As String
            Get
                Return _CMSG_ADVV
            End Get
            Set(Value As String)
                _CMSG_ADVV = Value
            End Set
        End Property
        Shared _CMSG_INIP As String = "INIP"
        Public Shared Property CMSG_INIP() As String
            Get
                Return _CMSG_INIP
            End Get
            Set(Value As String)
                _CMSG_INIP = Value
            End Set
        End Property
        Shared _CMSG_UDPC As String = "UDPC"
        Public Shared Property CMSG_UDPC() As String
            Get
                Return _CMSG_UDPC
            End Get
            Set(Value As String)
                _CMSG_UDPC = Value
            End Set
        End Property
        Shared _CMSG_NUMS As String = "NUMS"
        Public Shared Property CMSG_NUMS() As String
            Get
                Return _CMSG_NUMS
            End Get
            Set(Value As String)
                _CMSG_NUMS = Value
            End Set
        End Property
        Shared _CMSG_ATRN As String = "ATRN"
        Public Shared Property CMSG_ATRN() As String
            Get
                Return _CMSG_ATRN
            End Get
            Set(Value As String)
                _CMSG_ATRN = Value
            End Set
        End Property
        Shared _CMSG_QIDE As String = "QIDE"
        Public Shared Property CMSG_QIDE() As String
            Get
                Return _CMSG_QIDE
            End Get
            Set(Value As String)
                _CMSG_QIDE = Value
            End Set
        End Property
        Shared _CMSG_ADVD As String = "ADVD"
        Public Shared Property CMSG_ADVD() As String
            Get
                Return _CMSG_ADVD
            End Get
            Set(Value As String)
                _CMSG_ADVD = Value
            End Set
        End Property
        Shared _CMSG_FSID As String = "FSID"
        Public Shared Property CMSG_FSID() As String
            Get
                Return _CMSG_FSID
            End Get
            Set(Value As String)
                _CMSG_FSID = Value
            End Set
        End Property
        Shared _CMSG_FAST As String = "FAST"
        Public Shared Property CMSG_FAST() As String
            Get
                Return _CMSG_FAST
            End Get
            Set(Value As String)
                _CMSG_FAST = Value
            End Set
        End Property
        Shared _CMSG_PSNM As String = "PSNM"
        Public Shared Property CMSG_PSNM() As String
            Get
                Return _CMSG_PSNM
            End Get
            Set(Value As String)
                _CMSG_PSNM = Value
            End Set
        End Property
        Shared _CMSG_SHAB As String = "SHAB"
        Public Shared Property CMSG_SHAB() As String
            Get
                Return _CMSG_SHAB
            End Get
            Set(Value As String)
                _CMSG_SHAB = Value
            End Set
        End Property
        Shared _CMSG_FASM As String = "FASM"
        Public Shared Property CMSG_FASM() As String
            Get
                Return _CMSG_FASM
            End Get
            Set(Value As String)
                _CMSG_FASM = Value
            End Set
        End Property
        Shared _CMSG_BAST As String = "BAST"
        Public Shared Property CMSG_BAST() As String
            Get
                Return _CMSG_BAST
            End Get
            Set(Value As String)
                _CMSG_BAST = Value
            End Set
        End Property
        Shared _CMSG_BASM As String = "BASM"
        Public Shared Property CMSG_BASM() As String
            Get
                Return _CMSG_BASM
            End Get
            Set(Value As String)
                _CMSG_BASM = Value
            End Set
        End Property
        Shared _CMSG_LPID As String = "LPID"
        Public Shared Property CMSG_LPID() As String
            Get
                Return _CMSG_LPID
            End Get
            Set(Value As String)
                _CMSG_LPID = Value
            End Set
        End Property
        Shared _CMSG_STPL As String = "STPL"
        Public Shared Property CMSG_STPL() As String
            Get
                Return _CMSG_STPL
            End Get
            Set(Value As String)
                _CMSG_STPL = Value
            End Set
        End Property
        Shared _CMSG_LABL As String = "LABL"
        Public Shared Property CMSG_LABL() As String
            Get
                Return _CMSG_LABL
            End Get
            Set(Value As String)
                _CMSG_LABL = Value
            End Set
        End Property
        Shared _CMSG_BSID As String = "BSID"
        Public Shared Property CMSG_BSID() As String
            Get
                Return _CMSG_BSID
            End Get
            Set(Value As String)
                _CMSG_BSID = Value
            End Set
        End Property
        ''' <summary>
        ''' Last of the string tags; SsaMessageItem builds items only from the array tags, never
        ''' from any of these strings.
        ''' </summary>
        Shared _CMSG_S000 As String = "S000"
        Public Shared Property CMSG_S000() As String
            Get
                Return _CMSG_S000
            End Get
            Set(Value As String)
                _CMSG_S000 = Value
            End Set
        End Property
    End Class

End Class

End Namespace
