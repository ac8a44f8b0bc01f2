' Models level settings for input and output ports: clip and low levels, clip and low times, and
' reported clip and low states. It also builds, compares, copies and parses these objects.
' LivewireLevel keeps its values in protected fields and reads them inside TryDuringReadLock calls
' on the inherited m_ThreadLocker. The five-argument constructor and FromString write those fields
' directly. LivewireLevelInput and LivewireLevelOutput choose a concrete subclass from the port
' identifier, and both list classes create their items through those factories. Text goes both
' ways: FromString parses an "LVL ICH" line into a stereo pair, and the shared ToString passes a
' level to the formatter of its exact subclass.
Imports SeltaVo.Threading
Imports System.Linq.Expressions
Imports System.Reflection

Namespace Lwrp.Elements.SubElements.Lvl
  <Sap2.SapObject()>
  Partial Public Class LivewireLevel
    Inherits LwrpIndexedElement
    Implements ILivewireLevel, IThreadsafeBubblingNotifier

#Region "Fields"


    ''' <summary>
    ''' These fields hold the values behind the property getters. The five-argument constructor and
    ''' FromString assign them directly rather than going through the properties.
    ''' </summary>
    Protected m_Clip_Level As Single
    Protected m_Clip_Time As Integer
    Protected m_Low_Level As Single
    Protected m_Low_Time As Integer
    Protected m_Clip_State As String
    Protected m_Low_State As String
    Protected m_Last_State As String
#End Region

#Region "Property PropertyNames"

    Public Shared sm_ClipState_PropertyName As String
    Public Shared sm_LowState_PropertyName As String

#End Region

#Region "Properties"

#Region "Threadsafe"
#Region " Clip_Level "
    Public Overridable Property Clip_Level As Single Implements ILivewireLevel.Clip_Level
      Get
        ' Each getter seeds a local value and passes it to TryDuringReadLock with a lambda that
        ' reads the field and a -1 timeout. The getters below all follow the same pattern.
        Dim returnValue As Single = 0
        m_ThreadLocker.TryDuringReadLock(Of Single)(Function() m_Clip_Level, returnValue, -1)
        Return returnValue
      End Get
      Set(ByVal value As Single)
      End Set
    End Property
#End Region

#Region " Clip_Time "
    Public Overridable Property Clip_Time As Integer Implements ILivewireLevel.Clip_Time
      Get
        ' This getter is seeded with 60000, while the other numeric getters start from 0 or the
        ' Integer default.
        Dim returnValue As Integer = 60000
        m_ThreadLocker.TryDuringReadLock(Of Integer)(Function() m_Clip_Time, returnValue, -1)
        Return returnValue
      End Get
      Set(ByVal value As Integer)
      End Set
    End Property
#End Region

#Region "Low_Level"
    Public Overridable Property Low_Level As Single Implements ILivewireLevel.Low_Level
      Get
        Dim returnValue As Single = 0
        m_ThreadLocker.TryDuringReadLock(Of Single)(Function() m_Low_Level, returnValue, -1)
        Return returnValue
      End Get
      Set(ByVal value As Single)
      End Set
    End Property
#End Region

#Region "Low_Time"
    Public Overridable Property Low_Time As Integer Implements ILivewireLevel.Low_Time
      Get
        Dim returnValue As Integer = Nothing
        m_ThreadLocker.TryDuringReadLock(Of Integer)(Function() m_Low_Time, returnValue, -1)
        Return returnValue
      End Get
      Set(ByVal value As Integer)
      End Set
    End Property
#End Region


#Region "Last_State"
    Public Property Last_State As String
      Get
        Dim returnValue = String.Empty
        m_ThreadLocker.TryDuringReadLock(Of String)(Function() m_Last_State, returnValue, -1)
        Return returnValue
      End Get
      Private Set(ByVal value As String)
      End Set

    End Property
#End Region

#Region "Clip_State"
    Public Overridable ReadOnly Property Clip_State As String
      Get
        Dim returnValue As String = String.Empty
        m_ThreadLocker.TryDuringReadLock(Of String)(Function() m_Clip_State, returnValue, -1)
        Return returnValue
      End Get
    End Property

    ''' <summary>
    ''' Named string values for Clip_State. Clip_State has no setter, so m_Clip_State changes only
    ''' through code that can reach the protected field.
    ''' </summary>
    Public NotInheritable Class Clip_States
      Public Shared ReadOnly Clip As String = "CLIP"
      Public Shared ReadOnly NoClip As String = "NO-CLIP"
      Public Shared ReadOnly Unknown As String = ""
    End Class
#End Region

#Region "Low_State"
    Public Overridable ReadOnly Property Low_State As String
      Get
        Dim returnValue As String = String.Empty
        m_ThreadLocker.TryDuringReadLock(Of String)(Function() m_Low_State, returnValue, -1)
        Return returnValue
      End Get
    End Property

    Public NotInheritable Class Low_States
      Public Shared ReadOnly Low As String = "LOW"
      Public Shared ReadOnly NoLow As String = "NO-LOW"
      Public Shared ReadOnly Unknown As String = ""
    End Class
#End Region

#End Region

#End Region

#Region "Constructors"
#Region "New()"
    ''' <summary>
    ''' Runs the parameterless constructor first and then sets PortId. The = operator compares
    ''' PortId first, and LvlHoldList uses it to match items.
    ''' </summary>
    Public Sub New(ByVal id As String)
      Me.New
      Me.PortId = id
    End Sub

#End Region
#End Region

#Region "Methods"

#Region "Private"

    ''' <summary>
    ''' Turns a lambda such as Function() Clip_State into the text "Clip_State" by reading the
    ''' property from the expression body. A body that is not a property access makes a DirectCast
    ''' throw InvalidCastException.
    ''' </summary>
    Protected Shared Function GeneratePropertyName(Of T)(ByVal propertyExpression As Expression(Of Func(Of T))) As String
      Dim propertyName As String = String.Empty
      Dim memberExpression = DirectCast(propertyExpression.Body, MemberExpression)
      Dim property_ = DirectCast(memberExpression.Member, PropertyInfo)
      propertyName = property_.Name
      Return propertyName
    End Function

#End Region

#Region "Public"

    ''' <summary>
    ''' Creates an instance of the exact runtime type through its parameterless constructor. It then
    ''' copies, by reflection, every public property that has a setter, except ThreadLocker. Each
    ''' value is read through this object's getter and written through the copy's setter, so what
    ''' the copy receives depends on those setters.
    ''' </summary>
    Public Function ShallowCopy() As LivewireLevel
      Dim shallowClass = Activator.CreateInstance(Me.GetType)
      If shallowClass IsNot Nothing Then
        Dim propertyHandler As PropertyInfo
        For Each propertyHandler In Me.GetType.GetProperties
          If Not propertyHandler.Name = "ThreadLocker" AndAlso propertyHandler.CanWrite Then
            shallowClass.GetType.GetProperty(propertyHandler.Name).SetValue(shallowClass, propertyHandler.GetValue(Me, Nothing), Nothing)
          End If
        Next
      End If
      Return TryCast(shallowClass, LivewireLevel)
    End Function

    ''' <summary>
    ''' Returns the result of the = operator when the target is a LivewireLevel. Any other target
    ''' falls through to the Boolean default, which is False.
    ''' </summary>
    Public Overrides Function Equals(ByVal target As ILwrpIndexedElement) As Boolean
      Dim targetLevel As LivewireLevel = TryCast(target, LivewireLevel)
      If targetLevel IsNot Nothing Then
        Return Me.Equals(Me, targetLevel)
      End If
    End Function

    Public Sub ForceStateClear()
    End Sub

    Public Overloads Function Equals(ByVal otherLevel As LivewireLevel) As Boolean
      Return Equals(Me, otherLevel)
    End Function

    ''' <summary>
    ''' Both the instance and shared Equals overloads end up in the = operator below.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal livewireLevelOne As LivewireLevel, ByVal livewireLevelTwo As LivewireLevel) As Boolean
      Return livewireLevelOne = livewireLevelTwo
    End Function

    Public Shared Operator <>(ByVal LivewireOne As LivewireLevel, ByVal LivewireTwo As LivewireLevel) As Boolean
      Return Not LivewireOne = LivewireTwo
    End Operator
    ''' <summary>
    ''' Compares PortId, both states, both levels and both times, in that order, and AndAlso stops
    ''' at the first mismatch. Last_State is not compared, so two levels that differ only in
    ''' Last_State are equal.
    ''' </summary>
    Public Shared Operator =(ByVal LivewireOne As LivewireLevel, ByVal LivewireTwo As LivewireLevel) As Boolean
      Dim retValue As Boolean = True
      retValue = retValue AndAlso LivewireOne.PortId = LivewireTwo.PortId
      retValue = retValue AndAlso LivewireOne.Clip_State = LivewireTwo.Clip_State
      retValue = retValue AndAlso LivewireOne.Low_State = LivewireTwo.Low_State
      retValue = retValue AndAlso LivewireOne.Clip_Level = LivewireTwo.Clip_Level
      retValue = retValue AndAlso LivewireOne.Low_Level = LivewireTwo.Low_Level
      retValue = retValue AndAlso LivewireOne.Clip_Time = LivewireTwo.Clip_Time
      retValue = retValue AndAlso LivewireOne.Low_Time = LivewireTwo.Low_Time
      Return retValue
    End Operator

    ''' <summary>
    ''' These are the key names used in LVL text. LivewireLevelInputStereoPair.FromString matches
    ''' the first four of them.
    ''' </summary>
    Public NotInheritable Class AttributeNames
      Public Shared Property Clip_Level As String = "CLIP.LEVEL"
      Public Shared Property Clip_Time As String = "CLIP.TIME"
      Public Shared Property Low_Level As String = "LOW.LEVEL"
      Public Shared Property Low_Time As String = "LOW.TIME"
      Public Shared Property Last_State As String = ""
    End Class


    Public Overrides Function GetLwrpName() As String
      Return LwrpRoot.ElementNames.Lvl
    End Function

    Public Overrides Function ToString() As String
      Return ToString(Me)
    End Function

    ''' <summary>
    ''' Chooses the formatter by the exact runtime type, so a further subclass of either listed type
    ''' does not match. Nothing, or any other type, returns an empty string.
    ''' </summary>
    Public Shared Overloads Function ToString(ByVal source As LivewireLevel) As String
      Dim returnValue As String = String.Empty
      If source IsNot Nothing Then
        If source.GetType Is GetType(LivewireLevelSpeakerInputChannel) Then
          Dim castLevel = DirectCast(source, LivewireLevelSpeakerInputChannel)
          returnValue = LivewireLevelSpeakerInputChannel.ToString(castLevel)
        ElseIf source.GetType Is GetType(LivewireLevelInputStereoPair) Then
          Dim castLevel = DirectCast(source, LivewireLevelInputStereoPair)
          returnValue = LivewireLevelInputStereoPair.ToString(castLevel)
        End If
      End If
      Return returnValue
    End Function

#End Region

#End Region

  End Class

  <Sap2.SapObject()>
  Public Class LivewireLevelInput
    Inherits LivewireLevel

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal id As String)
      MyBase.New(id)
    End Sub

    ''' <summary>
    ''' Picks the subclass from the identifier. An identifier that contains a dot, such as "5.1",
    ''' gives a LivewireLevelSpeakerInputChannel, while "5" gives a LivewireLevelInputStereoPair.
    ''' </summary>
    Public Shared Function CreateItem(ByVal identifier As String) As LivewireLevelInput
      Dim returnValue As LivewireLevelInput = Nothing
      If identifier.Contains(".") Then
        returnValue = New LivewireLevelSpeakerInputChannel(identifier)
      Else
        returnValue = New LivewireLevelInputStereoPair(identifier)
      End If
      Return returnValue
    End Function

  End Class

  Public Class LivewireLevelInputList
    Inherits LwrpIndexedElementList(Of LivewireLevelInput)

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the item as Object, using the same dot rule as LivewireLevelInput.CreateItem.
    ''' </summary>
    Public Overrides Function CreateItem_Object(ByVal identifier As String) As Object
      Dim returnValue = LivewireLevelInput.CreateItem(identifier)
      Return returnValue
    End Function

    Public Shared Shadows Function CreateItem(ByVal identifier As String) As LivewireLevel
      Dim returnValue = LivewireLevelInput.CreateItem(identifier)
      Return returnValue
    End Function

  End Class

  <Sap2.SapObject()>
  Partial Public Class LivewireLevelInputStereoPair
    Inherits LivewireLevelInput
    Implements ILivewireLevelStereoPair

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal id As String)
      MyBase.New(id)
    End Sub

    ''' <summary>
    ''' Sets all four values under one write lock taken with a -1 timeout. The parameter order is
    ''' low level, low time, clip level, clip time, and LvlHoldItem passes its arguments in that
    ''' order.
    ''' </summary>
    Public Sub New(ByVal id As String, lowLevel As Single, lowTime As Integer, clipLevel As Single, clipTime As Integer)
      MyBase.New(id)
      If m_ThreadLocker.TryEnterWriteLock(-1) Then
        m_Low_Level = lowLevel
        m_Low_Time = lowTime
        m_Clip_Level = clipLevel
        m_Clip_Time = clipTime
        m_ThreadLocker.ExitWriteLock()
      End If
    End Sub

#End Region

#Region "Overrides Properties"

#Region "Properties that override base properties"

    Public Overrides Property Clip_Level As Single
      Get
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
#End Region

    Public Shared Shadows Function FromString(ByVal lvlMessage As String) As LivewireLevelInputStereoPair

      Dim returnValue As LivewireLevelInputStereoPair = Nothing
      ' LVL ICH 5 CLIP.LEVEL:-0.0 CLIP.TIME:60000 LOW.LEVEL:-45.2 LOW
      Dim lvlParts = lvlMessage.Trim.Split
      ' At least four tokens are needed, so that index 2 exists and at least one value token can
      ' follow; a shorter line returns Nothing. The id is token 2, which is "5" in the sample.
      If lvlParts.Count > 3 Then
        Dim id = lvlParts(2)
        ' Only input lines produce a result. A line starting with "LVL OCH " returns Nothing here.
        If lvlMessage.StartsWith("LVL ICH ") Then
          returnValue = New LivewireLevelInputStereoPair(id)
        Else
          Return returnValue
        End If
        Dim diff As String()
        Dim iVal As Integer
        Dim sVal As Single
        For Each item In lvlParts
          ' Tokens without a colon, such as the trailing LOW in the sample, are skipped.
          If item.Contains(":") Then
            diff = item.Split(":")
            ' A token is used only if it splits into exactly two parts and the second part parses
            ' as a float in the invariant culture. This means "-45.2" is read the same way
            ' whatever the local decimal separator is.
            If diff.Count = 2 AndAlso Single.TryParse(diff(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sVal) Then
              ' Time values are truncated toward zero: "60000" gives 60000, and "1.9" would give
              ' 1.
              iVal = CInt(Math.Truncate(sVal))
              ' The key is upper-cased before matching, so "clip.time" also matches. An unknown
              ' key is ignored and leaves its field at the default.
              Select Case diff(0).ToUpper
                Case "CLIP.LEVEL"
                  returnValue.m_Clip_Level = sVal
                Case "CLIP.TIME"
                  returnValue.m_Clip_Time = iVal
                Case "LOW.LEVEL"
                  returnValue.m_Low_Level = sVal
                Case "LOW.TIME"
                  returnValue.m_Low_Time = iVal
              End Select
            End If
          End If
        Next
      End If
      Return returnValue
    End Function

    Public NotInheritable Shadows Class AttributeNames
      Public Shared Property Clip_Level As String = "CLIP.LEVEL"
      Public Shared Property Clip_Time As String = "CLIP.TIME"
      Public Shared Property Low_Level As String = "LOW.LEVEL"
      Public Shared Property Low_Time As String = "LOW.TIME"
    End Class

    ''' <summary>
    ''' LvlHoldItem.TestIsInput decides the direction from whether this text begins with "LVL ICH".
    ''' </summary>
    Public Overrides Function ToString() As String Implements ILivewireLevelStereoPair.ToString
      Return ToString(Me)
    End Function

#End Region

  End Class


  <Sap2.SapObject()>
  Public Class LivewireLevelOutput
    Inherits LivewireLevel

#Region "Constructors"
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal id As String)
      MyBase.New(id)
    End Sub

#End Region

#Region "Methods"

#Region "Public"
    ''' <summary>
    ''' Uses the same dot rule as the input factory: an identifier containing a dot gives a
    ''' LivewireLevelSpeakerOutputChannel, and any other identifier gives a
    ''' LivewireLevelOutputStereoPair.
    ''' </summary>
    Public Shared Function CreateItem(ByVal identifier As String) As LivewireLevelOutput
      Dim returnValue As LivewireLevelOutput = Nothing
      If identifier.Contains(".") Then
        returnValue = New LivewireLevelSpeakerOutputChannel(identifier)
      Else
        returnValue = New LivewireLevelOutputStereoPair(identifier)
      End If
      Return returnValue
    End Function
#End Region

#End Region

  End Class

  Public Class LivewireLevelOutputList
    Inherits LwrpIndexedElementList(Of LivewireLevelOutput)

    Public Sub New()
      MyBase.New()
    End Sub

    Public Overrides Function CreateItem_Object(ByVal identifier As String) As Object
      Dim returnValue = LivewireLevelOutput.CreateItem(identifier)
      Return returnValue
    End Function

    Public Shared Shadows Function CreateItem(ByVal identifier As String) As LivewireLevel
      Dim returnValue = LivewireLevelOutput.CreateItem(identifier)
      Return returnValue
    End Function
  End Class

End Namespace
