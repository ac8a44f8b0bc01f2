Imports SeltaVo.Pathfinder.Lwcp
Imports SeltaVo.Pathfinder.Sap2

Namespace Routers.Livewire.IOs

    ''' <summary>Represents the IO on a virtual mixing console typically named Router.2.In1 to Router.2.In3 ...
    ''' Where they plug into the input of the Solo or PFL AudioAmp is the master output of this mixer.</summary>
    ''' <remarks></remarks>
    <SapObjectAttribute()>
    Public Class LivewireVmixSubMixOut
        Inherits MixingSource

        ''' <summary>A class that represents the logical master bus that gets exposed to the console properties for the GUI</summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Master output of a virtual mixing console. It has no state of its own, and the
        ''' constructors only forward to MixingSource.
        ''' </summary>
        Sub New(id As Integer, name As String)
            MyBase.New(id, name)
        End Sub

        Sub New(id As Integer, name As String, description As String)
            MyBase.New(id, name, description)
        End Sub

#Region ".  Properties   ."

        ''' <summary>Name of the SAP 2 property used for fade gain.</summary>
        Public Overrides ReadOnly Property GainSapPropertyName As String
            Get
                ' Gain is reported under the master gain property, not the per-channel fader gain
                ' property that LivewireVmixChannel uses.
                Return VMIX_MASTER_GAIN
            End Get
        End Property

#End Region

#Region ".  Methods   ."


        ''' <summary>
        ''' Sets a property value by the name of a property.
        ''' Message Format sent  MESSAGE value
        '''                      GAIN:LEVEL value
        '''                      GAIN:MUTE value
        '''                      KEY:KEYPRESSED value
        ''' </summary>
        ''' <param name="PropertyName">Name of property to set.</param>
        ''' <param name="value">New value for property.  May be empty string but not nothing (null).</param>
        ''' <returns>A list of properties that where changed as a result of this action.</returns>
        ''' <remarks>
        ''' A property that is not mapable to a property will cause the most derived class's (most
        ''' descendant) ApplyPropertiesImplementation method to be invoked with no properties changes. 
        ''' Failure to call his method will result in the retained value to not be set into place and 
        ''' lost once GC claims the object.
        ''' </remarks>
        Public Overrides Function SetPropertyValueByName(PropertyName As String, value As String) As List(Of String)
            ' No properties are settable here, so every name goes straight to the base class.
            Return MyBase.SetPropertyValueByName(PropertyName, value)
        End Function

        ''' <summary>
        ''' GainSapPropertyName is answered here; every other name goes to the base class.
        ''' </summary>
        Public Overrides Function GetPropertyValueByName(propertyName As String) As Object
            Dim returnValue As Object = Nothing
            If (String.Equals(propertyName, "GainSapPropertyName", StringComparison.OrdinalIgnoreCase)) Then
                returnValue = Me.GainSapPropertyName
            End If
            If (returnValue Is Nothing) Then
                returnValue = MyBase.GetPropertyValueByName(propertyName)
            End If
            Return returnValue
        End Function

#End Region

    End Class
End Namespace
