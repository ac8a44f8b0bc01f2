' Defines the base class for elements addressed through LWRP and the indexed variant that adds a
' port id. Both turn an element into LWRP text. ToString walks the properties of an attribute-name
' class and writes " NAME:value" pairs. GenerateLwrpChange builds a single-attribute change line
' from the PropertyNameToAttributeLookup that subclasses supply. Each instance owns a
' ReaderWriterLockSlim, which the PortId getter and setter take around every access. Equality
' compares the string form of every public property and throws on Nothing or on mismatched runtime
' types.
Imports SeltaVo.Pathfinder.Sap2

Namespace Lwrp
''' Base object for elements which are addressed through LWRP
Public MustInherit Class LwrpElement
    Inherits SapObject
    Implements ILwrpElement
    Implements IThreadsafeBubblingNotifier
#Region " Constants & Statics "
    ''' <summary>
    ''' Shared, so a single dictionary serves every subclass; its keys are compared ordinal and
    ''' case-insensitive.
    ''' </summary>
    Protected Shared m_Attributes As New System.Collections.Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Sentinel value: ToString writes a property whose string form equals this as an empty quoted
    ''' pair instead.
    ''' </summary>
    Public Shared NULLNULLNULL As String = "NULLNULLNULL"
#End Region

#Region " Properties "
    ''' <summary>
    ''' One lock per instance, created in the constructor; ShallowCopy copies this reference, so a
    ''' copy shares its lock with the original.
    ''' </summary>
    Protected m_ThreadLocker As System.Threading.ReaderWriterLockSlim
#End Region

#Region " Change notification "
    ''' <summary>
    ''' Changing events are raised before a change and may cancel it; changed events follow it.
    ''' </summary>
    Public ReadOnly Property ThreadLocker As System.Threading.ReaderWriterLockSlim Implements IThreadsafeNotifier.ThreadLocker
        Get
            Return m_ThreadLocker
        End Get
    End Property

    Public Event BubblePropertyChanging As ComponentModel.BubblePropertyChangingEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanging.BubblePropertyChanging
    Public Event BubblePropertyChanged As ComponentModel.BubblePropertyChangedEventHandler Implements ComponentModel.IBubbleNotifyPropertyChanged.BubblePropertyChanged
    Public Event PropertyChanging As ComponentModel.PropertyChangingEventHandler Implements ComponentModel.INotifyPropertyChanging.PropertyChanging
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Both bubbling raisers pass Me as the sender, so handlers see this element rather than the
    ''' originator of the event args.
    ''' </summary>
    Protected Overridable Sub OnBubblePropertyChanging(ByVal e As ComponentModel.IBubblePropertyChangingEventArgs)
        RaiseEvent BubblePropertyChanging(Me, e)
    End Sub

    Protected Overridable Sub OnBubblePropertyChanged(ByVal e As ComponentModel.IBubblePropertyChangedEventArgs)
        RaiseEvent BubblePropertyChanged(Me, e)
    End Sub
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The lock must exist before any PortId access, and subclasses get it through this
    ''' constructor.
    ''' </summary>
    Public Sub New()
        Me.m_ThreadLocker = New System.Threading.ReaderWriterLockSlim
    End Sub
#End Region

#Region " Methods "
#Region " Abstract Methods for children to Inherit "
    Public MustOverride Overrides Function ToString() As String
    ''' <summary>
    ''' MemberwiseClone is shallow: reference fields, including the lock, the port id string and any
    ''' collections, are shared with the copy.
    ''' </summary>
    Public Shared Function ShallowCopy(target As LwrpElement) As Object
        Return target.MemberwiseClone
    End Function

#Region " ToString Methods "
    ''' <summary>
    ''' Returns this object as a string, Properties 
    ''' </summary>
    ''' <param name="source">The object to convert to string</param>
    ''' <param name="attributeClass"></param>
    ''' <param name="elementName"></param>
    ''' <param name="finalProcessor">Can be used to process the name and value before they are added to the string</param>
    ''' <returns>The string representation of the attributes of the object</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ToString(source As LwrpElement,
                                              attributeClass As Type,
                                              Optional elementName As String = "",
                                              Optional finalProcessor As Func(Of String, String, String) = Nothing) _
                                              As String
        Validate.NotNothing(source, "source")
        ' The line starts with elementName; with the empty default the output begins with a space,
        ' either before the port id or before the first attribute.
        Dim myReturn = elementName
        Dim myAttributeClass = attributeClass
        Dim myIndexedSource As ILwrpIndexedElement
        myIndexedSource = TryCast(source, ILwrpIndexedElement)
        'Normal Lwrp command structure is "Command [IDENTIFIER] variable:value variable:value"
        If myIndexedSource IsNot Nothing Then
            ' Indexed elements put their port id right after the name, e.g. "GPO" becomes "GPO 2".
            myReturn &= String.Format(" {0}", myIndexedSource.PortId)
        End If

        ' Each attribute-class property is matched by name to a property on the runtime type of
        ' source; properties with no match are skipped.
        For Each attributeProperty In myAttributeClass.GetProperties
            If attributeProperty IsNot Nothing Then
                'Find the same method on the Target object
                Dim objectProperty = source.GetType.GetProperty(attributeProperty.Name)
                If objectProperty IsNot Nothing Then
                    Dim forceQuotes As Boolean
                    Dim forceDisplay As Boolean
                    If objectProperty.GetCustomAttributes(GetType(ForceQuotesAttribute), False).Count > 0 Then
                        forceQuotes = True
                    Else
                        forceQuotes = False
                    End If
                    If objectProperty.GetCustomAttributes(GetType(ForceDisplayInToString), False).Count > 0 Then
                        forceDisplay = True
                    Else
                        forceDisplay = False
                    End If
                    Dim objectValue = objectProperty.GetValue(source, New Object() {})
                    ' A Nothing value is never written; an empty string is written only when the
                    ' property carries ForceDisplayInToString.
                    If objectValue IsNot Nothing Then
                        Dim myValueString = objectValue.ToString
                        'The file contains details about this item
                        'This is to allow for display of attributes info like mute:0 volume:0 which traditionally would show up as nothing in lwrp
                        If Not myValueString.IsNullOrEmpty OrElse forceDisplay Then
                            ' The sentinel becomes two quote characters, so the attribute is
                            ' written as NAME:"".
                            If myValueString = NULLNULLNULL Then myValueString = """"""
                            'if it has space covnverted to ""
                            If myValueString.Contains(" ") OrElse
                               myValueString.Contains(".") Then 'Im Adding , because period is breaking ADI on dsc9
                                myValueString = """" & myValueString & """"
                            Else
                                'Does any thing else have to be quoted
                                If myValueString <> NULLNULLNULL AndAlso
                                        myValueString <> """""" Then
                                    ' Other values are quoted only under ForceQuotes, and never
                                    ' when they are already the empty quoted pair.
                                    If forceQuotes Then
                                        myValueString = """" & myValueString & """"
                                    End If
                                End If
                            End If
                            'Find the property so it can be exported
                            Dim myAttributeName = attributeProperty.GetValue(attributeProperty, New Object() {})
                            Dim myAttributeNameString = myAttributeName.ToString
                            If finalProcessor IsNot Nothing Then
                                ' The processor gets the name and the already quoted value, and
                                ' its result replaces the whole " name:value" fragment, leading
                                ' space included.
                                myReturn &= finalProcessor(myAttributeNameString, myValueString)
                            Else
                                myReturn &= String.Format(" {0}:{1}", myAttributeNameString, myValueString)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Every result ends in CRLF, even when no attribute was written.
        myReturn &= ControlChars.CrLf


        Return myReturn
    End Function



#End Region


#Region " Lwrp Control Methods "
    ''' <summary>
    ''' Generates an LWRP Change command Based on the information provided At the <paramref name="targetObject"/>
    ''' </summary>
    Public Overridable Function GenerateLwrpChangeCommand(propertyName As String, propertyValue As String) As String Implements ILwrpElement.GenerateLwrpChangeCommand
        ' Delegates to the shared builder with this element as the target.
        Return LwrpElement.GenerateLwrpChange(Me, propertyName, propertyValue)
    End Function
    ''' <summary>
    ''' Generates an LWRP Change For <paramref name="targetObject"/> modifying <paramref name="propertyName"/> to the <paramref name="propertyValue"/> provided
    ''' </summary>
    ''' <returns>An LWRP "Set" command of type LwrpCommand, that obv can be Stringed</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateLwrpChange(targetObject As ILwrpElement, propertyName As String, propertyValue As String) As String
        Dim myReturn = String.Empty
        Dim attributeName = String.Empty
        'Retrieve the attribute name if it exists on this model
        Dim myAttributeSuccess = False
        ' Both lookups must succeed; if the name is missing from the mapping or the type has no
        ' such public instance property, the result is String.Empty.
        myAttributeSuccess = targetObject.PropertyNameToAttributeLookup.TryGetValue(propertyName, attributeName)
        'Retrieve the Property that should know something about the change requested
        Dim propertyInfo = targetObject.GetType.GetProperty(propertyName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.IgnoreCase)
        If myAttributeSuccess AndAlso propertyInfo IsNot Nothing Then
            Dim forceQuotes As Boolean
            If propertyInfo.GetCustomAttributes(GetType(ForceQuotesAttribute), False).Count > 0 Then
                forceQuotes = True
            Else
                forceQuotes = False
            End If
            ' The command word is the runtime type name in upper case, not GetLwrpName.
            myReturn = targetObject.GetType.Name.ToUpperInvariant
            Dim myIndexedParent = TryCast(targetObject, ILwrpIndexedElement)

            If myIndexedParent IsNot Nothing Then
                myReturn &= String.Format(" {0}", myIndexedParent.PortId)
            End If
            'Clean the values up so they can be used in the command string
            Dim newValue As String = propertyValue

            'Quote values that needs to be quoted
            If newValue.IsNullOrEmpty Then
                ' An empty or Nothing value becomes "" so the line still carries a value.
                newValue = """"""
            Else
                ' For example, a type named Src with PortId 3, attribute NAME and value Studio A
                ' gives SRC 3 NAME:"Studio A".
                If newValue.Contains(" ") OrElse
                   newValue.Contains(".") OrElse
                   forceQuotes Then
                    newValue = """" & newValue & """"
                End If
            End If
            'construct the final version of the newValue
            If attributeName = String.Empty Then
                ' An attribute mapped to an empty name produces the nameless form, with just the
                ' value after the identifier.
                myReturn &= String.Format(" {0}", newValue)
            Else
                myReturn &= String.Format(" {0}:{1}", attributeName, newValue)
            End If
        End If

        Return myReturn
    End Function
#End Region
#End Region

#Region " Operators "

    Public Shared Operator <>(itemOne As LwrpElement, itemTwo As LwrpElement) As Boolean
        ' Built on =, so it throws in the same cases.
        Return Not itemOne = itemTwo
    End Operator
    Public Shared Operator =(itemOne As LwrpElement, itemTwo As LwrpElement) As Boolean
        Dim myReturn As Boolean
        ' Either operand being Nothing throws ArgumentNullException, so comparing an element with
        ' Nothing cannot be done through this operator.
        If itemOne IsNot Nothing AndAlso itemTwo IsNot Nothing Then
            If itemOne.GetType Is itemTwo.GetType Then
                Dim myType = itemOne.GetType
                ' Stays True only while every public property of the runtime type has equal string
                ' forms on both items.
                Dim myHasEveryAttributeChanged = True
                For Each propertyInfo In myType.GetProperties
                    Dim outGoingToStringValue = propertyInfo.GetValue(itemOne, Nothing).ToString
                    Dim incomingToStringValue = propertyInfo.GetValue(itemTwo, Nothing).ToString
                    myHasEveryAttributeChanged = myHasEveryAttributeChanged AndAlso outGoingToStringValue = incomingToStringValue
                Next
                myReturn = myHasEveryAttributeChanged
            Else
                myReturn = False
                ' Items of different runtime types throw instead of comparing as unequal.
                Throw New Exception("Items are not the same type")
            End If
        Else
            myReturn = False
            Throw New ArgumentNullException
        End If
        Return myReturn

    End Operator

#End Region

#Region " Functions "
    ''' <summary>
    ''' The list names the properties that changed; at this level no property is handled, so it is
    ''' always empty.
    ''' </summary>
    Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
        Dim myReturn As New List(Of String)
        Return myReturn
    End Function
    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
        Dim myReturn As Object = Nothing

        ' FriendlyName is matched case-insensitively; if it is Nothing or the name differs, the
        ' base lookup answers.
        If String.Equals(PropertyName, sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then
            myReturn = FriendlyName
        End If
        If myReturn Is Nothing Then
            myReturn = GetBasePropertyValueByName(PropertyName)
        End If

        Return myReturn
    End Function
#End Region
#Region " Mappings "
    ''' <summary>
    ''' Maps LWRP attribute names back to property names.
    ''' </summary>
    Public MustOverride ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String) Implements ILwrpElement.AttributeToPropertyNameLookup
    ''' <summary>
    ''' GenerateLwrpChange reads this to turn a property name into its attribute name.
    ''' </summary>
    Public MustOverride ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String) Implements ILwrpElement.PropertyNameToAttributeLookup
        Public MustOverride Function GetLwrpName() As String Implements ILwrpElement.GetLwrpName
#End Region

    Public Class AttributeNames

    End Class

#End Region

End Class



''' <summary>
''' Adds a port id that serves as the element's identifier in LWRP lines and in list lookups.
''' </summary>
<SapObjectAttribute()>
Public MustInherit Class LwrpIndexedElement
    Inherits LwrpElement
    Implements ILwrpIndexedElement
#Region " Constants & Statics "
    ''' <summary>
    ''' LwrpIndexedElementList uses this as the name of its lookup index and finds items by matching
    ''' it against PortId.
    ''' </summary>
    Public Shared sm_PortId_PropertyName As String = "PortId"

#End Region

#Region " Properties "
    <SapObjectId()> _
    <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RW, SapPropertyAttribute.SyntaxTypes.TXT, False, False, "", False, "", "")>
    Public Property PortId As String Implements ILwrpIndexedElement.PortId
        Get
            Dim myReturn As String = String.Empty
            ' A timeout of -1 waits without limit; re-entering the lock from a thread that already
            ' holds it throws under the default no-recursion policy. The getter yields an empty
            ' string only if the lock is not obtained.
            If m_ThreadLocker.TryEnterReadLock(-1) Then
                myReturn = m_PortId
                m_ThreadLocker.ExitReadLock()
            End If
            Return myReturn
        End Get
        Set(ByVal value As String)
            ' If the write lock is not obtained, the assignment is silently dropped.
            If m_ThreadLocker.TryEnterWriteLock(-1) Then
                m_PortId = value
                m_ThreadLocker.ExitWriteLock()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts empty, so a new element has no identifier until PortId is set, as CreateItem in the
    ''' list does.
    ''' </summary>
    Private m_PortId As String = ""

#End Region

#Region " Constructors "
    Sub New()

    End Sub
#End Region

#Region " Methods "

    Public MustOverride Overrides Function ToString() As String
    Public Overloads Shared Function ToString(target As LwrpIndexedElement,
                                              attributeClass As Type,
                                              Optional elementName As String = "",
                                              Optional finalProcessor As Func(Of String, String, String) = Nothing) _
                                              As String
        Return LwrpElement.ToString(target, attributeClass, elementName, finalProcessor)
    End Function
 

    Public MustOverride Overloads Function Equals(target As ILwrpIndexedElement) As Boolean Implements ILwrpIndexedElement.Equals
#Region " Functions "
    ''' This Method is thread Safe Will Not Return Before Lock is obtained
    Public Overrides Function SetPropertyValueByName(propertyName As String, value As String) As List(Of String)
        Dim myReturn As New List(Of String)
        Dim myPropChanged = False
        Dim cleaned As String
        ' The value is cleaned before the comparison, so a raw value that cleans to the current
        ' port id reports no change.
        cleaned = Lwcp.LwcpMessageProperty.CleanString(value)
        ' Only PortId is handled here; any other name returns an empty list and is not passed to
        ' the base.
        If String.Equals(propertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
            If Me.PortId <> cleaned Then
                Me.PortId = cleaned
                myPropChanged = True
            End If
        End If
        If myPropChanged Then
            ' The name is returned as the caller spelled it, not as "PortId".
            myReturn.Add(propertyName)
        End If
        Return myReturn
    End Function

    Public Overrides Function GetPropertyValueByName(PropertyName As String) As Object
        Dim myReturn As Object = Nothing

        If String.Equals(PropertyName, "PortId", StringComparison.OrdinalIgnoreCase) Then
            myReturn = Me.PortId
        End If
        If myReturn Is Nothing Then
            ' Names other than PortId fall through to LwrpElement, which checks FriendlyName
            ' before the base lookup.
            myReturn = MyBase.GetPropertyValueByName(PropertyName)
        End If

        Return myReturn
    End Function
#End Region
#End Region
    Public Class AttributeNames

    End Class
End Class


End Namespace
