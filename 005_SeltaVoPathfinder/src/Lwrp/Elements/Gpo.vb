' Represents a GPO element of the LWRP model as a Gpio subtype that also acts as a device
' destination. Property access arrives by name. SetPropertyValueByName cleans the incoming text,
' stores PinStates or PortId, and reports which one changed. GetPropertyValueByName answers the
' names handled here and passes any other name, or a Nothing result, to the base class. Text
' output comes from the shared formatters in Gpio and LwrpIndexedElement, which are fed the GPO
' element name and the AttributeNames type. The attribute-to-property lookups are static: they are
' built once in the shared constructor and handed to every instance by reference.
Imports System.ComponentModel
Imports SeltaVo.Pathfinder.Sap2
Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Core
Imports NLog
Imports SeltaVo.Pathfinder.Internal.Routing

Namespace Lwrp.Elements

    <SapObject()> _
    Public Class Gpo
        Inherits Gpio
        Implements IDeviceDestination

        ''' <summary>
        ''' One NLog logger is shared by all Gpo instances and is named after this class's full type
        ''' name.
        ''' </summary>
        Private Shared m_Logger As Logger = LogManager.GetLogger(GetType(Gpo).FullName)

#Region "SAP Stuff"

        ''' <summary>
        ''' Holds the LWRP attribute names as shared properties. Configuration_ToString passes this
        ''' type, rather than an instance, to the indexed-element formatter.
        ''' </summary>
        Public Class AttributeNames
            Public Shared Property PinStates As String = ""
        End Class

        Public Overrides Function GetLwrpName() As String
            Return LwrpRoot.ElementNames.Gpo
        End Function

        Public Overrides Function ToString() As String
            Return ToString(Me)
        End Function

        ''' <summary>
        ''' Returns the two-argument Equals result only when the other element is a Gpo. For any
        ''' other type, including Nothing, TryCast gives Nothing and the function yields the Boolean
        ''' default, False.
        ''' </summary>
        Public Overloads Overrides Function Equals(otherObject As ILwrpIndexedElement) As Boolean
            Dim o = TryCast(otherObject, Gpo)

            If o IsNot Nothing Then
                Return Equals(Me, o)
            End If

        End Function

        Public Overloads Function Equals(otherObject As Gpo) As Boolean
            Return Equals(Me, otherObject)
        End Function

        ''' <summary>
        ''' Uses the indexed-element formatter with AttributeNames and the GPO element name.
        ''' ToString, by contrast, goes through Gpio's formatter, so the two outputs can differ.
        ''' </summary>
        Public Overloads Shared Function Configuration_ToString(source As Gpo) As String

            Dim result As String = LwrpIndexedElement.ToString(source,
                                                               GetType(AttributeNames),
                                                               LwrpRoot.ElementNames.Gpo,
                                                               Nothing)

            Return result
        End Function

        Public Overloads Shared Function ToString(source As Gpo) As String

            Dim result As String = Gpio.ToString(source, LwrpRoot.ElementNames.Gpo)

            Return result
        End Function

        ''' <summary>
        ''' MemberwiseClone copies fields one to one, so the copy shares every reference-type field
        ''' with the original. Shadows hides the base member so that callers holding a Gpo get a Gpo
        ''' back.
        ''' </summary>
        Public Shadows Function ShallowCopy() As Gpo
            Dim returnObject = CType(Me.MemberwiseClone, Gpo)
            Return returnObject
        End Function

#End Region

        ''' <summary>
        ''' Returns a one-item list holding the caller's PropertyName spelling when a value changed.
        ''' It returns an empty list when nothing changed or when the name is neither PinStates nor
        ''' PortId, and such names are not passed to the base class.
        ''' </summary>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)

            Dim changedProperties = New List(Of String)

            Dim isChanged As Boolean = False
            Dim cleansedValue As String = LwcpMessageProperty.CleanString(value)

            If String.Equals(PropertyName, NameOf(PinStates), StringComparison.OrdinalIgnoreCase) Then

                Dim originalValue = Me.PinStates
                Me.PinStates = cleansedValue
                ' Compares what the property holds after assignment with the old value, ignoring
                ' case. Setting "ab" over "AB" still performs the assignment but reports no
                ' change.
                Dim isPropertyChanged = Not String.Equals(originalValue, Me.PinStates, StringComparison.OrdinalIgnoreCase)
                If isPropertyChanged Then
                    isChanged = True
                End If

            ElseIf String.Equals(PropertyName, NameOf(PortId), StringComparison.OrdinalIgnoreCase) Then

                ' PortId is assigned only when the cleaned value differs from the current one.
                If PortId <> cleansedValue Then
                    PortId = cleansedValue
                    isChanged = True
                End If

            End If

            If isChanged Then
                changedProperties.Add(PropertyName)
            End If

            Return changedProperties

        End Function

        ''' <summary>
        ''' Tries the names handled here in order. If none matches, or the matched value is Nothing,
        ''' the base class is asked with the same name, so a Nothing PinStates or PortId falls
        ''' through to MyBase.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object

            Dim returnValue As Object = Nothing

            If String.Equals(propertyName, SapObject.sm_FriendlyName, StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.FriendlyName

            ElseIf String.Equals(propertyName, NameOf(PinStates), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.PinStates

            ElseIf String.Equals(propertyName, NameOf(Pins), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.Pins

            ElseIf String.Equals(propertyName, NameOf(PortId), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.PortId

            ElseIf String.Equals(propertyName, NameOf(DeviceIoType), StringComparison.OrdinalIgnoreCase) Then

                returnValue = Me.DeviceIoType

            End If

            If returnValue Is Nothing Then

                returnValue = MyBase.GetPropertyValueByName(propertyName)

            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' Read-only and constant, so every GPO reports the same destination kind whatever its
        ''' state.
        ''' </summary>
        <SapProperty(SapPropertyAttribute.ReadWriteAbilitys.RO, SapPropertyAttribute.SyntaxTypes.TXT, False, True)> _
        Public ReadOnly Property DeviceIoType As DeviceIoTypes Implements IDeviceDestination.DeviceIoType
            Get
                Return DeviceIoTypes.AxiaGpoDestination
            End Get
        End Property

        ''' <summary>
        ''' Shared by all instances. The overriding property returns this same dictionary, so any
        ''' change a caller makes to it is seen by every Gpo.
        ''' </summary>
        Private Shared sm_AttributeToPropertyNameLookup As Dictionary(Of String, String)

        Public Overrides ReadOnly Property AttributeToPropertyNameLookup As Dictionary(Of String, String)
            Get
                Dim returnReference = sm_AttributeToPropertyNameLookup
                Return returnReference
            End Get
        End Property

        Private Shared sm_PropertyNameToAttributeLookup As Dictionary(Of String, String)

        Public Overrides ReadOnly Property PropertyNameToAttributeLookup As Dictionary(Of String, String)
            Get
                Dim returnReference = sm_PropertyNameToAttributeLookup
                Return returnReference
            End Get
        End Property

        ''' <summary>
        ''' Runs once, before the type is first used. The reverse map is built by swapping each
        ''' pair, so property names in the forward map must be unique or Add throws
        ''' ArgumentException. Both maps ignore case.
        ''' </summary>
        Shared Sub New()

            sm_AttributeToPropertyNameLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            With sm_AttributeToPropertyNameLookup
                .Add("", NameOf(PinStates))
            End With

            sm_PropertyNameToAttributeLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            For Each pair In sm_AttributeToPropertyNameLookup
                sm_PropertyNameToAttributeLookup.Add(pair.Value, pair.Key)
            Next

        End Sub

    End Class

End Namespace
