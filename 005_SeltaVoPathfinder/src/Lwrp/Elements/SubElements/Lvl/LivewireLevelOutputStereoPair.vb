' Models the output-side stereo-pair level-alarm settings: a low threshold and duration and a clip
' threshold and duration, all kept in inherited fields. Instances come from the constructors or
' from FromString, which parses an LVL OCH text line into a new object. ToString hands formatting
' to a shared overload. The property overrides forward to LivewireLevelOutput, and AttributeNames
' lists the key strings the parser recognises.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp.Elements.SubElements.Lvl
<SapObject()>
Partial Public Class LivewireLevelOutputStereoPair
    Inherits LivewireLevelOutput
    Implements ILivewireLevelStereoPair


    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal id As String)
        MyBase.New(id)
    End Sub
    Public Sub New(ByVal id As String, ByVal low_Level As Single, ByVal low_Time As Integer, ByVal clip_Level As Single, ByVal clip_Time As Integer)
        MyBase.New(id)
        ' The four fields are set together under the inherited write lock; if the lock is not
        ' obtained, they keep their default values.
        If (m_ThreadLocker.TryEnterWriteLock(-1)) Then
            m_Low_Level = low_Level
            m_Low_Time = low_Time
            m_Clip_Level = clip_Level
            m_Clip_Time = clip_Time
            m_ThreadLocker.ExitWriteLock()
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the shared ToString overload, passing this instance.
    ''' </summary>
    Public Overrides Function ToString() As String Implements ILivewireLevelStereoPair.ToString
        Return ToString(Me)
    End Function

    Public Shared Shadows Function FromString(ByVal lvlMessage As String) As LivewireLevelOutputStereoPair
        Dim arrayKeyValue() As String
        Dim tw As String
        Dim result As LivewireLevelOutputStereoPair = Nothing

        ' The trimmed message is split on whitespace and needs more than three tokens, so a line
        ' holding only a command and an id returns Nothing, as does any line not starting with
        ' "LVL OCH ".
        Dim arrayMessage = lvlMessage.Trim.Split
        If arrayMessage.Count > 3 Then

            ' Set an id suffix for anonymous/dynamically discovered objects
            tw = arrayMessage(2)
            ' Token index 2 is used as the id only after the prefix matches.
            If lvlMessage.StartsWith("LVL OCH ") Then
                result = New LivewireLevelOutputStereoPair(tw)
            Else
                Return Nothing
            End If

            ' Itterate through the values instead of the collection.
            ' Take the first value seen as the last value.
            Dim i32 As Integer
            ' Every token is scanned, including the leading ones, which have no colon and are
            ' skipped; a later duplicate key overwrites an earlier one. Example: "LVL OCH 101
            ' low.level:-200 CLIP.TIME:50" gives id 101, Low_Level -200 and Clip_Time 50.
            For Each tw In arrayMessage
                If tw.Contains(":") Then
                    arrayKeyValue = tw.Split(":"c) ' sigAL1:14

                    ' Tokens with more than one colon are ignored.
                    If (arrayKeyValue.Count = 2) Then
                        ' Values must parse as whole numbers, so a fractional value such as -20.5
                        ' is skipped and leaves that field unchanged.
                        If Integer.TryParse(arrayKeyValue(1), i32) Then
                            Select Case arrayKeyValue(0).ToUpper
                                Case "CLIP.LEVEL"
                                    ' Fields are written without the lock because the object is
                                    ' still local to this method.
                                    result.m_Clip_Level = i32
                                Case "CLIP.TIME"
                                    result.m_Clip_Time = i32
                                Case "LOW.LEVEL"
                                    result.m_Low_Level = i32
                                Case "LOW.TIME"
                                    result.m_Low_Time = i32
                            End Select
                        End If
                    End If
                End If
            Next

        End If

        Return result

    End Function

    ' Properties with AbilityStereoPair

    Public Overrides Property Clip_Level As Single
        Get
            ' The four overrides add no behaviour; each reads and writes through the base
            ' property.
            Return MyBase.Clip_Level
        End Get
        Set(value As Single)
            MyBase.Clip_Level = value
        End Set
    End Property

    Public Overrides Property Clip_Time As Integer
        Get
            Return MyBase.Clip_Time
        End Get
        Set(value As Integer)
            MyBase.Clip_Time = value
        End Set
    End Property

    Public Overrides Property Low_Level As Single
        Get
            Return MyBase.Low_Level
        End Get
        Set(value As Single)
            MyBase.Low_Level = value
        End Set
    End Property

    Public Overrides Property Low_Time As Integer
        Get
            Return MyBase.Low_Time
        End Get
        Set(value As Integer)
            MyBase.Low_Time = value
        End Set
    End Property

    ''' <summary>
    ''' FromString matches its own literals after upper-casing, so changing these settable names
    ''' does not change parsing.
    ''' </summary>
    Public NotInheritable Class AttributeNames

        Public Shared Property Clip_Level As String = "CLIP.LEVEL"
        Public Shared Property Clip_Time As String = "CLIP.TIME"
        Public Shared Property Low_Level As String = "LOW.LEVEL"
        Public Shared Property Low_Time As String = "LOW.TIME"

    End Class
End Class
End Namespace
