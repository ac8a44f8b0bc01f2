Imports System.Reflection

''' <summary>
''' A property of TOwner, read and written through its PropertyInfo.
''' </summary>
Public Class PropertyInfoExtended(Of TOwner)
    Implements IPropertyInfoExtended

    ''' <summary>
    ''' This is the reflected property that every read and write goes through; it is set once in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly m_Info As PropertyInfo

    Public Sub New(info As PropertyInfo)
        m_Info = info
    End Sub

    Public ReadOnly Property Info As PropertyInfo Implements IPropertyInfoExtended.Info
        Get
            Return m_Info
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IPropertyInfoExtended.Name
        Get
            Return m_Info.Name
        End Get
    End Property

    Public Function GetValue(parentClass As Object) As Object Implements IPropertyInfoExtended.GetValue
        ' No index arguments are passed, so only non-indexed properties can be read. Reflection
        ' exceptions, such as one for a wrong owner type, reach the caller unchanged.
        Return m_Info.GetValue(parentClass, Nothing)
    End Function

    Public Sub SetValue(parentClass As Object, value As Object) Implements IPropertyInfoExtended.SetValue
        ' The value is passed as it is, without conversion, so it must already fit the property's
        ' type.
        m_Info.SetValue(parentClass, value, Nothing)
    End Sub
End Class
