Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp.Analogues
Imports SeltaVo.Collections.Concurrent.Generic
Imports SeltaVo.Threading

Namespace Lwcp.DataRoot.Generic.ButtonPanel
  ''' <summary>
  ''' BUT
  ''' </summary>
  <SapObject()>
  Public MustInherit Class ButBase
    Inherits StaticObjectAnalogue

#Region "Constructors"
    Public Sub New()
      ' The base class's lock guards these fields, so KEY, TEXT and IND are read under that same
      ' lock.
      If Me.m_ThreadLocker.TryEnterWriteLock(-1) Then

        ' initialize other members...
        Me.m_Key = String.Empty
        Me.m_Text = String.Empty
        Me.m_Ind = String.Empty

        Me.m_ThreadLocker.ExitWriteLock()
      End If
    End Sub

    Public Sub New(ByVal identifier As String)
      ' this call chains to the base constructor which configures the class ready to consume messages
      Me.New
      Me.Id = identifier
    End Sub
#End Region
#Region "Private Members"
    Private Shared sm_Logger As NLog.Logger = NLog.LogManager.GetLogger(GetType(BUT).FullName)

    Private m_Key As String
    Private m_Text As String
    Private m_Ind As String

#End Region 'Private Members
#Region "Public Properties"

    ''' <summary>
    ''' KEY
    ''' </summary>
    ''' <remarks>
    ''' [(BASE)] - Manage button value. Set the BUT text to any of the following to set the button value.
    ''' UP
    ''' DOWN
    ''' </remarks>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)> _
    Public Property KEY As String
      Get
        Dim theResult As String = String.Empty
        ' theResult keeps String.Empty if TryDuringReadLock does not assign it.
        Me.m_ThreadLocker.TryDuringReadLock(Function() m_Key, theResult)
        Return theResult
      End Get
      Set(ByVal value As String)
        ' The KEY lambda and the m_Key lambda must refer to the same member, so the change is
        ' reported under the right name.
        Me.SetProperty(Function() Me.KEY, Function() m_Key, value)
      End Set
    End Property

    ''' <summary>
    ''' TEXT
    ''' </summary>
    ''' <remarks>
    ''' [(BASE)] - Manage the button text.
    ''' See Appendix B.3 for syntax formating for the text value.
    ''' </remarks>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)> _
    Public Property TEXT As String
      Get
        Dim theResult As String = String.Empty
        Me.m_ThreadLocker.TryDuringReadLock(Function() m_Text, theResult)
        Return theResult
      End Get
      Set(ByVal value As String)
        Me.SetProperty(Function() Me.TEXT, Function() m_Text, value)
      End Set
    End Property

    ''' <summary>
    ''' IND
    ''' </summary>
    ''' <remarks>
    '''  [(BASE)] - Manage button indicator.  Set the BUT text to one of the following words to set the indicator state.  
    ''' ON - Illuminate lamp indicator.
    ''' FLASH - At default rate
    ''' FLASH_ULTRA
    ''' FLASH_FAST
    ''' FLASH_MEDIUM
    ''' FLASH_SLOW
    ''' FLASH_WINK
    ''' Units supporting "WIN16" graphics, implement as follows:
    ''' FLASH_Ultra
    ''' FLASH_Fast
    ''' FLASH_MEDIUM
    ''' FLASH_SLOW
    ''' FLASH_Wink
    ''' OFF - Extinguishes indicator
    ''' </remarks>
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT)> _
    Public Property IND As String
      Get
        Dim theResult As String = String.Empty
        Me.m_ThreadLocker.TryDuringReadLock(Function() m_Ind, theResult)
        Return theResult
      End Get
      Set(ByVal value As String)
        Me.SetProperty(Function() Me.IND, Function() m_Ind, value)
      End Set
    End Property

#End Region 'Public Properties
    ''' <summary>
    ''' These are the KEY values listed in the KEY remarks. The fields are Shared ReadOnly, not
    ''' Const, so they cannot be used in Select Case constant labels.
    ''' </summary>
    Public NotInheritable Class KeyStates
      Public Shared ReadOnly down As String = "DOWN"
      Public Shared ReadOnly up As String = "UP"
    End Class
    ''' <summary>
    ''' These are the IND values listed in the IND remarks. FLASH uses the default rate and the
    ''' FLASH_* values pick a specific rate.
    ''' </summary>
    Public NotInheritable Class Indicators
      Public Shared ReadOnly flash_ultra As String = "FLASH_ULTRA"
      Public Shared ReadOnly flash_fast As String = "FLASH_FAST"
      Public Shared ReadOnly flash_medium As String = "FLASH_MEDIUM"
      Public Shared ReadOnly flash_slow As String = "FLASH_SLOW"
      Public Shared ReadOnly flash_wink As String = "FLASH_WINK"
      Public Shared ReadOnly [on] As String = "ON"
      Public Shared ReadOnly [off] As String = "OFF"
      Public Shared ReadOnly flash As String = "FLASH"
    End Class
#Region "SubObject Collections"

    ''' <summary>
    ''' Visual Basic strings have no escape sequences, so this holds two characters, a backslash and
    ''' "n", not a line break.
    ''' </summary>
    Public Shared sm_NewLine As String = "\n"
    <SapSubObjectList()>
    Public Overrides ReadOnly Property ObjectChildren As BubblingNotifyingCollection(Of ILwcpObjectAnalogue)
      Get
        ' Each read builds a new empty collection. Items added to the returned instance are not
        ' kept, and two reads never return the same object.
        Dim theResult As New BubblingNotifyingCollection(Of ILwcpObjectAnalogue)()
        Return theResult
      End Get
    End Property
#End Region ' Subobject Collections
  End Class
End Namespace
